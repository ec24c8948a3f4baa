''' <summary>
''' Fills a report grid with one group through ReportService.AddGridRows, then hides a panel
''' through ReportService.HidePanelIfMatch, printing what a form would show.
''' </summary>
Module Program
    Sub Main()
        Dim grid As New DataGridView()
        grid.ColumnCount = 6
        ReportService.AddGridRows(New String("x"c, 150), "Group A", "1", grid, "Header")
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow Then Console.WriteLine("[" & row.Cells(5).Value & "] " & row.Cells(1).Value)
        Next

        Dim panel As New Panel()
        ReportService.HidePanelIfMatch("plain text", panel)
        Console.WriteLine("Panel visible: " & panel.Visible)
        ReportService.HidePanelIfMatch("text with " & StringResources.GetString(25133), panel)
        Console.WriteLine("Panel visible: " & panel.Visible)
    End Sub
End Module
