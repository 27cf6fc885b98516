' Writes diagnostic text into per-application log files under a Logs folder, newest entry first.
' Every overload funnels into the string, header and app Write, and the exception overloads first
' flatten the exception with ExpToString.
Imports System.IO
Imports GalmelioMais.Core.Extensions

Public Class Log
    Public Shared Function GetPath() As String
        Dim path = C.Config.AppPath() & "Logs" & IO.Path.DirectorySeparatorChar
        If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
        Return path
    End Function


    Public Shared Function ExpToString(ex As Exception) As String
        Dim e = "DATA: "
        Try
            ' Data entries are appended after the exception text. A failure here, such as an entry
            ' whose value is Nothing, is logged on its own and the entries gathered so far are
            ' kept.
            If Not ex.Data Is Nothing Then

                For Each tc As DictionaryEntry In ex.Data
                    e &= vbCrLf & String.Format(" Key: '{0}' Value: '{1}'", tc.Key.ToString, tc.Value.ToString)
                Next
            End If
        Catch ex2 As Exception
            Write(ex2.ToString, "ExpToString")
        End Try

        Return ex.ToString & vbCrLf & vbCrLf & e
    End Function


    Public Shared Sub Write(ex As String, header As String, app As GalmelioMais.Core.Shared.AppItem)
        Try
            ' AppItem.Any writes to log.txt; other apps use their description with spaces removed.
            Dim file = GetPath() & If(app = GalmelioMais.Core.Shared.AppItem.Any, "log", Replace(app.GetDescription, " ", "")) & ".txt"
            Dim text As String = ""

            If IO.File.Exists(file) Then
                text = IO.File.ReadAllText(file)
            End If

            Dim frm As String = " {0} {1} ----- {2} {0} "
            Dim pad = "".PadLeft(40, "#"c)

            ' The whole file is read and rewritten with the new entry prepended, so entries read
            ' newest first; an empty header prints n/a.
            text = String.Format(frm, pad, If(header = "", "n/a", header), Now()) & vbCrLf & vbCrLf & ex & vbCrLf & vbCrLf & vbCrLf & text

            ' Any I/O failure is swallowed, so logging never throws to the caller.
            IO.File.WriteAllText(file, text)
        Catch

        End Try

    End Sub

    Public Shared Sub Write(ex As String, header As String)
        Write(ex, header, GalmelioMais.Core.Shared.AppItem.Any)
    End Sub

    Public Shared Sub Write(ex As String)
        Write(ex, "", GalmelioMais.Core.Shared.AppItem.Any)
    End Sub

    Public Shared Sub Write(ex As Exception, header As String, app As GalmelioMais.Core.Shared.AppItem)
        Write(ExpToString(ex), header, app)
    End Sub
    Public Shared Sub Write(ex As Exception, header As String)
        Write(ex, header, GalmelioMais.Core.Shared.AppItem.Any)
    End Sub

    Public Shared Sub Write(ex As Exception)
        Write(ex, "", GalmelioMais.Core.Shared.AppItem.Any)
    End Sub

End Class
