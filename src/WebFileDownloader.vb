Imports GalmelioMais.Core

Public Class WebFileDownloader

    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event SizeObtained(ByVal iFileSize As Long)
    Public Event DownloadFailed(ex As Exception)
    Public Event Complete()

    Public Function Download(url As String, path As String) As Boolean

        'Gera o atalho do arquivo temporario, jah que salva o arquivo baixado com outro nome
        Dim tempFilePath = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetFileName(path))

        'Se o arquivo existe no temp, use-o
        If (path.EndsWith(".zip") OrElse path.EndsWith(".7z")) AndAlso IO.File.Exists(tempFilePath) Then
            IO.File.Copy(tempFilePath, path, True)
            RaiseEvent Complete()
            Return True
        End If

        'Make a valid UrlIn all situations
        Dim iurl = url.Replace("://", ":///").Replace("//", "/")

        'If is HTTP, add a random parameter for non-caching
        If iurl.StartsWith("http") Then iurl &= "?_=" & Guid.NewGuid.ToString

        Try
            'Abre o arquivo local para salvar o resultado
            Using localfile As New System.IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)

                'Estabelece a requisicao de download
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(iurl)

                'Importante para reconhecer os protocolos: HTTP (pede password e user), FILE, FTP
                request.UseDefaultCredentials = True

                'You may need to employ logic to conditionally set the proxy
                'if it's in use
                request.Proxy = System.Net.WebRequest.GetSystemWebProxy()

                'O timeout é muito importante, impede que servidores parados fique tentando fazer O download por encrenca
                request.Timeout = 900000

                'Executa a request, e usa o resultado pra ir acumulando
                Dim response As System.Net.WebResponse = request.GetResponse

                'Processa o resultado da requisicao e envia o evento com o tamanho da requisicao\arquivo
                RaiseEvent SizeObtained(response.ContentLength)

                'Estabelece um Stream entre os dois endpoints de escrita
                Using responseStream As IO.Stream = response.GetResponseStream

                    'Cria um buffer temporario de 4k
                    Dim bufferSize As Integer = 4096
                    Dim buffer(bufferSize) As Byte

                    'Estima o tamanho do pacote de dados sendo recebido
                    Dim currentDataRead As Integer = 0
                    Dim totalBytesRead As Integer = 0

                    'Do Until
                    Do
                        'Le um pacote
                        currentDataRead = responseStream.Read(buffer, 0, bufferSize)

                        'Escreve o buffer lido
                        localfile.Write(buffer, 0, currentDataRead)

                        'Acumula o buffer
                        totalBytesRead += currentDataRead

                        'Lets play nice here
                        If response.ContentLength >= 0 AndAlso response.ContentLength < totalBytesRead Then
                            RaiseEvent AmountDownloadedChanged(response.ContentLength)
                        Else
                            RaiseEvent AmountDownloadedChanged(totalBytesRead)
                        End If

                    Loop While currentDataRead <> 0

                    'Finaliza a request
                    request.Abort()

                End Using 'Fecha o stream de dados
            End Using 'Salva o arquivo no disco

            'Jah que a moda é zippar, melhor salvar o réquiem de download na pasta temp, jah que salvar na aplicacao as vezes corrompe
            If path.EndsWith(".zip") OrElse path.EndsWith(".7z") Then
                IO.File.Copy(path, tempFilePath)
            End If

            'Sinaliza que terminou
            RaiseEvent Complete()

            'Chegou até aqui, deu certo
            Return True

        Catch ex As Exception
            Log.Write(ex, "Download - De: " & iurl & vbNewLine & "Para: " & path)
            RaiseEvent DownloadFailed(ex)

            Return False
        End Try

    End Function

    Public Function DownloadByRoot(file As String, path As String) As Boolean
        For Each s In C.Config.URLs
            'If File can not be reached, lets try to next one
            If Not CanDownloadFile(s.URL & file) Then
                Continue For
            End If

            'DownloadFailed... try with the next 
            If Not Download(s.URL & file, path) Then
                Continue For
            End If

            'Download success
            Return True
        Next
        Return False
    End Function

    Public Function DownloadByUpdater(file As String, path As String) As Boolean
        For Each s In C.Config.URLs
            'If File can not be reached, lets try to next one
            If Not CanDownloadFile(s.URLUpdater & file) Then
                Continue For
            End If

            'DownloadFailed... try with the next 
            If Not Download(s.URLUpdater & file, path) Then
                Continue For
            End If

            'Download success
            Return True
        Next
        Return False
    End Function

    Public Function CanDownloadFile(url As String) As Boolean
        'Make a valid UrlIn all situations
        Dim iurl = url.Replace("://", ":///").Replace("//", "/")

        'If is HTTP, add a random parameter for non-caching
        If iurl.StartsWith("http") Then iurl &= "?_=" & Guid.NewGuid.ToString

        Try
            'Abre o arquivo local para salvar o resultado
            Dim r As System.Net.WebRequest = System.Net.WebRequest.Create(New Uri(iurl))

            'Timeout bigger than what AWS need to wake up the server
            r.Timeout = 60000

            'Faz um teste para ver se o link existe
            If TypeOf r Is System.Net.HttpWebRequest Then r.Method = "HEAD"

            'Necessario para algumas configuração de proxy
            r.Proxy = System.Net.WebRequest.GetSystemWebProxy()

            Dim resp As System.Net.WebResponse = r.GetResponse

            'No memory leak here
            r.Abort()

            'If the server was located... Do we can reach this file now?
            Return Not TypeOf resp Is System.Net.HttpWebResponse OrElse (CType(resp, System.Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.OK)


        Catch ex As Exception
            Log.Write(ex, "CanDownloadFile(" & url & ")")
            Return False
        End Try
    End Function

    Public Function GetURLRootFolder(file As String) As String
        For Each s In C.Config.URLs
            If CanDownloadFile(s.URL & file) Then
                Return s.URL & file
            End If
        Next
        Return ""
    End Function

    Public Function GetURLUpdaterFolder(file As String) As String
        For Each s In C.Config.URLs
            If CanDownloadFile(s.URLUpdater & file) Then
                Return s.URLUpdater & file
            End If
        Next
        Return ""
    End Function

End Class
