Public Class ReportServiceTests
    <Fact>
    Public Sub AddGridRows_SplitsEachGroupIntoLinesAboveTheLastRow()
        ' 6 columns with the new-row line at the bottom, as FillReportGrid leaves the grid.
        Dim grid As New DataGridView()
        grid.ColumnCount = 6
        Dim header As String = "H"
        Dim prefix As String = header & StringResources.GetString(72328)
        Dim text As String = New String("a"c, 171 - Len(prefix))

        ReportService.AddGridRows(text, "first", "1", grid, header)
        ReportService.AddGridRows("ab" & StringResources.GetString(23773) & "cd", "second", "2", grid, header)
        ReportService.AddGridRows("", "empty", "3", grid, header)

        ' 171 characters give lines of 85, 85 and 1; the marker ends the first line of the second
        ' group and its first character is skipped.
        Assert.Equal(6, grid.Rows.Count)
        Assert.True(grid.Rows(5).IsNewRow)
        Assert.Equal(prefix & text, grid.Rows(0).Cells(1).Value & grid.Rows(1).Cells(1).Value & grid.Rows(2).Cells(1).Value)
        Assert.Equal(85, CStr(grid.Rows(1).Cells(1).Value).Length)
        Assert.Equal(prefix & "ab", grid.Rows(3).Cells(1).Value)
        Assert.Equal(Mid(StringResources.GetString(72323), 2) & "cd", grid.Rows(4).Cells(1).Value)
        Assert.Equal({"first", Nothing, Nothing, "second", Nothing}, Enumerable.Range(0, 5).Select(Function(i) grid.Rows(i).Cells(5).Value))
        Assert.Equal("second", grid.Rows(4).Cells(4).Value)
    End Sub

    <Fact>
    Public Sub HidePanelIfMatch_HidesThePanelOnlyWhenTheTextHoldsTheMatch()
        Dim panel As New Panel()
        ReportService.HidePanelIfMatch("no match here", panel)
        Assert.True(panel.Visible)
        ReportService.HidePanelIfMatch("x" & StringResources.GetString(25133) & "y", panel)
        Assert.False(panel.Visible)
    End Sub
End Class
