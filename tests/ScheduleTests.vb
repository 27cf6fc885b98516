''' <summary>
''' The schedule option lists of the GUI.
''' </summary>
Public Class ScheduleTests
    <Fact>
    Public Sub OptionListsCoverEveryChoice()
        Dim service As New Service()
        Assert.Equal({0, 1, 2, 3}, service.PreencheFrequencia().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("pk"))))
        Dim days = service.PreencheDias()
        ' Days have eight keys, 0 to 7. Key 1 is Sunday, the first named day.
        Assert.Equal(Enumerable.Range(0, 8), days.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("pk"))))
        Assert.Equal("Todos Domingos", days.Rows(1)("value"))
        Dim hours = service.PreencheHoras()
        ' Hours run from -1 to 23, 25 rows in all. Row 8 holds key 7, shown as 7:00, so a row's
        ' index is its key plus one.
        Assert.Equal(Enumerable.Range(-1, 25), hours.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("pk"))))
        Assert.Equal("7:00", hours.Rows(8)("value"))
        ' Rows come back accepted rather than in the Added state.
        Assert.Equal(DataRowState.Unchanged, hours.Rows(0).RowState)
    End Sub
End Class
