' Writes and removes a fixed "application offline" page in a given folder. Save writes the HTML
' markup to the file named by Name, and Delete removes that same file, so both calls must be given
' the same folder. The page text tells users the application is being updated.
Imports GalmelioMais.Core.Extensions

''' <summary>
''' Templates para facilitar configuração de ficheiros.
''' </summary>
Friend Class App_Offline
    Public Shared Function Name() As String
        Return "app_offline.htm"
    End Function
    Public Shared Function HTML() As String
        Return "<html xmlns='http://www.w3.org/1999/xhtml'> <head> <title>Application Offline</title> <style type='text/css'> div { background-color:#ffffcc; padding-top:10px; padding-bottom:10px; padding-left:10px; padding-right:10px; border-style:solid; border-color:Black; border-width:1px; } </style> </head> <body> <div> Aplica&ccedil;&atilde;o est&aacute; em actualiza&ccedil;&atilde;o neste momento. <br /> Tente novamente dentro de 2 minutos. <br /> Caso o erro persista, por favor, contacte a administra&ccedil;&atilde;o. </div> </body> </html>"
    End Function
    Public Shared Sub Save(ByVal folder As String)
        ' Combine adds a separator only when folder lacks one, e.g. "C:\Site\" gives
        ' "C:\Site\app_offline.htm".
        IO.File.WriteAllText(IO.Path.Combine(folder, Name), HTML)
    End Sub
    Public Shared Sub Delete(ByVal folder As String)
        ' File.Delete does not fail when the file is absent (the folder must exist), so calling
        ' Delete without a prior Save causes no error.
        IO.File.Delete(IO.Path.Combine(folder, Name))
    End Sub

End Class
