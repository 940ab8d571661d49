' CreateObject finds the stand-in under Mono by loading each assembly beside the tests; from several
' test classes at once that fails now and then, so the tests of this assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Workbooks for the engine's tests, as the engine finds them: a first sheet "Data" of rows with
''' RawData, RawDataCols (whole columns) and one sheet name per column, made with ClosedXML (the
''' stand-in adds no names) and opened through CreateObject("Excel.Application").
''' </summary>
Friend Module TestWorkbooks

    Friend ReadOnly Headings As String() = {"Region", "Entity", "Period", "Amount"}

    Friend ReadOnly Rows As Object()() = {
        New Object() {"North", "E1", #1/31/2010#, 100},
        New Object() {"South", "E2", #1/31/2010#, 50},
        New Object() {"North", "E2", #2/28/2010#, 25},
        New Object() {"East", "E1", #2/28/2010#, 10}}

    ''' <summary>A path in a new folder of its own.</summary>
    Friend Function NewPath(fileName As String) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(folder)
        Return IO.Path.Combine(folder, fileName)
    End Function

    ''' <summary>Saves the data workbook, lets more be added to it first, and opens it.</summary>
    Friend Function DataBook(Optional addMore As Action(Of XLWorkbook) = Nothing, Optional withRawDataCols As Boolean = True) As Object
        Dim path = NewPath("Book.xlsx")
        Using made As New XLWorkbook()
            Dim sheet = made.Worksheets.Add("Data")
            For c = 0 To Headings.Length - 1
                sheet.Cell(1, c + 1).Value = Headings(c)
                sheet.DefinedNames.Add(Headings(c), sheet.Column(c + 1).AsRange())
                For r = 0 To Rows.Length - 1
                    sheet.Cell(r + 2, c + 1).Value = XLCellValue.FromObject(Rows(r)(c))
                Next
            Next
            made.DefinedNames.Add("RawData", sheet.Range(1, 1, Rows.Length + 1, Headings.Length))
            If withRawDataCols Then made.DefinedNames.Add("RawDataCols", sheet.Range("A:D"))
            If addMore IsNot Nothing Then addMore(made)
            made.SaveAs(path)
        End Using
        Return Open(path)
    End Function

    Friend Function Open(path As String) As Object
        Return CreateObject("Excel.Application").Workbooks.Open(path)
    End Function

End Module
