Public Class ScheduleTests
    <Fact>
    Public Sub Probe()
        Console.WriteLine("entry: " & If(Reflection.Assembly.GetEntryAssembly()?.Location, "(none)") & " cwd: " & Environment.CurrentDirectory & " apppath: " & C.Config.AppPath())
        Assert.Equal(4, New Service().PreencheFrequencia().Rows.Count)
    End Sub
End Class
