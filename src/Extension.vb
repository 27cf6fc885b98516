''' <summary>
''' Adds extension helpers that turn an object into a DateTime, using the caller's default when the
''' value is Nothing or not a date, and that turn an enum value into its member name.
''' </summary>
Public Module Extension

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToDate(ByVal value As Object, ByVal ifNull As DateTime) As DateTime
        If value Is Nothing Then Return ifNull
        If Not IsDate(value) Then Return ifNull
        Return CDate(value)

    End Function

    ''' <summary>
    ''' Transform enum item in string name
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetName(Of T)(ByVal app As T) As String
        ' Enum.GetName returns Nothing when the value matches no defined member of T.
        Return System.Enum.GetName(GetType(T), app)
    End Function
End Module
