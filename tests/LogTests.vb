''' <summary>
''' The text logs, newest entry first.
''' </summary>
Public Class LogTests
    Public Sub New()
        World.EnterNewFolder()
    End Sub

    <Fact>
    Public Sub NewestEntryComesFirstInTheAppsFile()
        Log.Write("first", "h1")
        Log.Write("second")
        Dim text = File.ReadAllText(Path.Combine(Log.GetPath(), "log.txt"))
        ' Log.Write puts new entries first, so the later text appears earlier in log.txt.
        Assert.True(text.IndexOf("second") < text.IndexOf("first"))
        ' A write without a second argument records n/a in that place.
        Assert.Contains(" n/a ----- ", text)
        Assert.Contains(" h1 ----- ", text)

        Dim ex As New InvalidOperationException("boom")
        ex.Data("key") = "value"
        ' Passing an app sends the entry to that app's own file, and the exception's Data pairs
        ' are written out with it.
        Log.Write(ex, "h2", AppItem.InovarAlunos)
        Dim appLog = File.ReadAllText(Path.Combine(Log.GetPath(), "InovarAlunos.txt"))
        Assert.Contains("boom", appLog)
        Assert.Contains("Key: 'key' Value: 'value'", appLog)
    End Sub
End Class
