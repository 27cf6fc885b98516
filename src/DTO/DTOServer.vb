Namespace DTO
''' <summary>
''' DTO para gerir Servers.
''' </summary>
Public Class DTOServer
    Private _URL As String
    Public ReadOnly Property URL() As String
        Get
            Return _URL
        End Get
    End Property
    Public ReadOnly Property URLUpdater() As String
        Get
            ' Plain concatenation adds no separator, so URL must end with a slash: a URL of
            ' "base/" gives "base/inovarupdater/", but "base" gives "baseinovarupdater/".
            Return URL & "inovarupdater/"
        End Get
    End Property
    Public Sub New(ByVal url As String)
        _URL = url
    End Sub
End Class
End Namespace
