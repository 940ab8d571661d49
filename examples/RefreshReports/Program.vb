' Refreshes every visible report sheet of a report workbook (.xlsx) from its data sheet, the new
' source rows going into their groups, and saves the workbook.
' Run: mono RefreshReports.exe report.xlsx
Module Program
    Sub Main(args As String())
        Dim path = IO.Path.GetFullPath(args(0))
        Dim book = CreateObject("Excel.Application").Workbooks.Open(path)
        Call New Evdavia.XLBI.WorkbookDataRefresher(book).RefreshWorkbookData()
        book.SaveAs(path)
        Console.WriteLine("Refreshed the reports of " & path)
    End Sub
End Module
