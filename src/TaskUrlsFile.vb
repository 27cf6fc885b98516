' Keeps a list of URLs in taskurls.dat and fires a GET request at each. Load returns the file's
' lines as they are, creating the file if absent. Persist writes back only distinct http/https
' URLs. CallAllUrls checks each loaded line with ValidUrl before starting an asynchronous request
' whose response is only closed.
Imports System
Imports System.IO
Imports System.Net
Imports GalmelioMais.Core.Extensions
Imports GalmelioMais.Core.Extensions.Collections

Public Class TaskUrlsFile
#Region "File based persistence"

    Private Const PERSISTENCE_FILE As String = "taskurls.dat"

    Public Shared Function Load() As List(Of String)
        If Not File.Exists(PERSISTENCE_FILE) Then
            File.WriteAllText(PERSISTENCE_FILE, "")
        End If

        ' Lines are not filtered here, so blank or invalid entries come back too; CallAllUrls
        ' skips them.
        Return File.ReadAllLines(PERSISTENCE_FILE).ToList()
    End Function

    Public Shared Function Persist(ByVal urls As List(Of String)) As Boolean
        Dim content As New Text.StringBuilder

        For Each url In urls.Distinct
            If Not ValidUrl(url) Then
                Continue For
            End If
            content.AppendLine(url)
        Next

        File.WriteAllText(PERSISTENCE_FILE, content.ToString)

        Return True
    End Function

#End Region

    Public Shared Sub CallAllUrls()
        For Each url In Load()
            If Not ValidUrl(url) Then
                Continue For
            End If

            Log.Write("Calling http task: " & url)

            Try
                Dim request As HttpWebRequest = WebRequest.Create(url)
                request.Method = "GET"
                request.Accept = "application/json"

                ' The request travels as the state object so ResponseCallback can end it. The loop
                ' never waits, so the final log entry marks requests started, not finished.
                request.BeginGetResponse(New AsyncCallback(AddressOf ResponseCallback), request)
            Catch ex As Exception
                Log.Write(ex, "Failed http task: " & url)
            End Try
        Next

        Log.Write("All http tasks called.")
    End Sub

    Private Shared Sub ResponseCallback(ByVal asyncResult As IAsyncResult)
        Try
            Dim request As HttpWebRequest = asyncResult.AsyncState

            ' Disposing the response releases the connection; any error while ending the request
            ' is swallowed.
            Using response As HttpWebResponse = request.EndGetResponse(asyncResult)
                'No need to do anything...
            End Using
        Catch
            'Probably timeout... I don't care
        End Try
    End Sub

    Private Shared Function ValidUrl(ByVal url As String) As Boolean
        Dim validSchemas As String() = New String() {Uri.UriSchemeHttp, Uri.UriSchemeHttps}
        Dim uriResult As Uri = Nothing

        Dim result As Boolean = Uri.TryCreate(url, UriKind.Absolute, uriResult)
        If Not result Then
            Return False
        End If

        Return uriResult.Scheme.IsIn(validSchemas)
    End Function

End Class
