' Declares a generated WCF client contract for a licensing SOAP service. Its one operation sends a
' license-data request message to the Action URI given on it and returns the matching response
' message, with ReplyAction "*" so the reply's action is not checked.
Option Strict On
Option Explicit On


Namespace GalmelioLicensesWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="GalmelioLicensesWS.LicensesSoap", [Namespace]:="http://licensing.example/")>  _
    Public Interface LicensesSoap
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://licensing.example/GetLicenseData", ReplyAction:="*")>  _
        Function GetLicenseData(ByVal request As Services.GalmelioLicensesWS.GetLicenseDataRequest) As Services.GalmelioLicensesWS.GetLicenseDataResponse
    End Interface
    
End Namespace
