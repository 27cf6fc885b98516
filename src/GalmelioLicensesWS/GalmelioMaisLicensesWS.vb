' Client proxy for a SOAP licensing service that sends four values and receives one string. A
' caller either fills a GetLicenseDataRequest by hand or uses the four-argument GetLicenseData
' overload, which builds the request for it. The request carries a GetLicenseDataRequestBody.
' Because the message contracts are unwrapped, each body object itself becomes the XML element
' named in its MessageBodyMember attribute. The response comes back as GetLicenseDataResponse,
' whose body holds the single result string. LicensesSoapClient sends it through the channel that
' ClientBase manages.
Namespace GalmelioLicensesWS

    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> _
    Public Partial Class GetLicenseDataRequest

        ''' <summary>
        ''' Since IsWrapped is False, this body is serialized directly as the "GetLicenseData"
        ''' element, so it acts as the operation's wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetLicenseData", [Namespace]:="http://licenses.vendor.example/", Order:=0)> _
        Public Body As Services.GalmelioLicensesWS.GetLicenseDataRequestBody

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal Body As Services.GalmelioLicensesWS.GetLicenseDataRequestBody)
            MyBase.New()
            Me.Body = Body
        End Sub
    End Class

    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://licenses.vendor.example/")> _
    Partial Public Class GetLicenseDataRequestBody

        ''' <summary>
        ''' Always serialized, even when 0, because EmitDefaultValue is left at its default.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=0)> _
        Public appItem As Integer

        ''' <summary>
        ''' With EmitDefaultValue False, a Nothing value is left out of the XML entirely rather than
        ''' sent as an empty element; the same holds for nif.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False, Order:=1)> _
        Public printName As String

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False, Order:=2)> _
        Public nif As String

        ''' <summary>
        ''' Always sent, so an unset version goes out as 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)> _
        Public majorVersion As Integer

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Arguments follow the same order as the DataMember Order values 0 to 3, which is the
        ''' order the elements appear on the wire.
        ''' </summary>
        Public Sub New(ByVal appItem As Integer, ByVal printName As String, ByVal nif As String, ByVal majorVersion As Integer)
            MyBase.New()
            Me.appItem = appItem
            Me.printName = printName
            Me.nif = nif
            Me.majorVersion = majorVersion
        End Sub
    End Class

    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=False)> _
    Public Partial Class GetLicenseDataResponse

        <System.ServiceModel.MessageBodyMemberAttribute(Name:="GetLicenseDataResponse", [Namespace]:="http://licenses.vendor.example/", Order:=0)> _
        Public Body As Services.GalmelioLicensesWS.GetLicenseDataResponseBody

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal Body As Services.GalmelioLicensesWS.GetLicenseDataResponseBody)
            MyBase.New()
            Me.Body = Body
        End Sub
    End Class

    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced), _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://licenses.vendor.example/")> _
    Partial Public Class GetLicenseDataResponseBody

        ''' <summary>
        ''' If the service omits this element, deserialization leaves the field as Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False, Order:=0)> _
        Public GetLicenseDataResult As String

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal GetLicenseDataResult As String)
            MyBase.New()
            Me.GetLicenseDataResult = GetLicenseDataResult
        End Sub
    End Class

    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")> _
    Partial Public Class LicensesSoapClient
        Inherits System.ServiceModel.ClientBase(Of Services.GalmelioLicensesWS.LicensesSoap)
        Implements Services.GalmelioLicensesWS.LicensesSoap

        ''' <summary>
        ''' Takes its binding and address from the application configuration endpoint defined for
        ''' the LicensesSoap contract.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>
        ''' Uses the named configuration endpoint but replaces its address with remoteAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Builds the client entirely in code, with no configuration entry required.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Function GetLicenseData(ByVal request As Services.GalmelioLicensesWS.GetLicenseDataRequest) As Services.GalmelioLicensesWS.GetLicenseDataResponse Implements Services.GalmelioLicensesWS.LicensesSoap.GetLicenseData
            ' ClientBase opens the channel on first use. The call blocks until the reply arrives,
            ' and communication or SOAP faults surface as exceptions here.
            Return MyBase.Channel.GetLicenseData(request)
        End Function

        ''' <summary>
        ''' Convenience overload that hides the message contracts. Null strings are passed through
        ''' and then omitted from the XML, as described on the body fields.
        ''' </summary>
        Public Function GetLicenseData(ByVal appItem As Integer, ByVal printName As String, ByVal nif As String, ByVal majorVersion As Integer) As String
            Dim inValue As Services.GalmelioLicensesWS.GetLicenseDataRequest = New Services.GalmelioLicensesWS.GetLicenseDataRequest()
            inValue.Body = New Services.GalmelioLicensesWS.GetLicenseDataRequestBody()
            inValue.Body.appItem = appItem
            inValue.Body.printName = printName
            inValue.Body.nif = nif
            inValue.Body.majorVersion = majorVersion
            ' The cast sends the call through the interface implementation above, so both
            ' overloads share one channel path.
            Dim retVal As Services.GalmelioLicensesWS.GetLicenseDataResponse = CType(Me, Services.GalmelioLicensesWS.LicensesSoap).GetLicenseData(inValue)
            ' Returns Nothing when the response carried no result element.
            Return retVal.Body.GetLicenseDataResult
        End Function
    End Class

End Namespace
