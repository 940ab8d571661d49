Imports Evdavia.NET.ReportTreeInterfaces

''' <summary>
''' The report jobs on workbooks opened through the Excel stand-in: a data sheet and report sheets
''' laid out as the renderer lays them out (columns as RenderColumns orders them).
''' </summary>
Public Class ReportSheetTests

    ''' <summary>
    ''' The data headings. Each heading also names its whole data column, and the report reuses them
    ''' in columns D-I.
    ''' </summary>
    Private Shared ReadOnly Columns As String() = {"ID", "Region", "Product", "Account", "Label", "Amount"}
    ''' <summary>
    ''' The rows are in ID order: North has IDs 1, 2 and 5, South has 3 and 4. Amounts total 33 for
    ''' North and 12 for South.
    ''' </summary>
    Private Shared ReadOnly Source As Object()() = {
        New Object() {"1", "North", "A", "Sales", "one", 10},
        New Object() {"2", "North", "B", "Sales", "two", 20},
        New Object() {"3", "South", "A", "Costs", "three", 5},
        New Object() {"4", "South", "C", "Costs", "four", 7},
        New Object() {"5", "North", "A", "Costs", "five", 3}}
    ''' <summary>
    ''' For what-if slot n, MID takes the 4 characters at (n-1)*4+n of the row's factor text, so
    ''' slot 1 reads "1.00" from "1.00|" and slot 2 would start at 6. The factor is multiplied by
    ''' the sign and the Amount found by the row's ID.
    ''' </summary>
    Private Const AmountFormula As String = "=MID(XLG_WIF_PRM,(XLG_WI_COL-1)*4+XLG_WI_COL,4)*XLG_SC*(INDEX(Data!Amount,MATCH(ID,Data!ID,0),1))"

    ''' <summary>
    ''' Extra rows go after the standard ones, so their IDs are last in the data sheet.
    ''' </summary>
    Private Shared Function Plus(ParamArray rows As Object()()) As Object()()
        Return Source.Concat(rows).ToArray()
    End Function

    ''' <summary>
    ''' Headings go in row 1 and data from row 2, with a sheet-level name over each heading's whole
    ''' column. RawData spans from the heading row to the last data row, so five rows give
    ''' $A$1:$F$6.
    ''' </summary>
    Private Shared Function DataBook(rows As Object()()) As XLWorkbook
        Dim xl As New XLWorkbook()
        Dim data = xl.Worksheets.Add("Data")
        For c = 1 To Columns.Length
            data.Cell(1, c).Value = Columns(c - 1)
            data.DefinedNames.Add(Columns(c - 1), "Data!$" & XLHelper.GetColumnLetterFromNumber(c) & ":$" & XLHelper.GetColumnLetterFromNumber(c))
            For r = 1 To rows.Length
                ' FromObject keeps numbers as numbers, so Amount can be summed, and keeps text as
                ' text.
                data.Cell(r + 1, c).Value = XLCellValue.FromObject(rows(r - 1)(c - 1))
            Next
        Next
        data.DefinedNames.Add("RawDataCols", "Data!$A:$F")
        data.DefinedNames.Add("RawData", "Data!$A$1:$F$" & (rows.Length + 1))
        Return xl
    End Function

    ''' <summary>
    ''' A report sheet over the data sheet's rows with the given IDs, grouped by the first levels of
    ''' Region, Product, Account: columns A hidden ID, B sign, C what-if factors, D ID, E-G the group
    ''' columns, H Label (first visible), I Amount; row 1 what-if slots, 2 headings, 3 template, 5 on data.
    ''' </summary>
    Private Shared Function WithReport(xl As XLWorkbook, sheetName As String, levels As Integer, ParamArray ids As String()) As XLWorkbook
        Dim ws = xl.Worksheets.Add(sheetName)
        ' One name per column, A to I, in the order RenderColumns gives its columns, as checked in
        ' the first render test.
        Dim names = {"XLGENIE_HIDDENID", "XLG_SC", "XLG_WIF_PRM"}.Concat(Columns).ToList()
        For c = 1 To names.Count
            ws.DefinedNames.Add(names(c - 1), Whole(sheetName, c))
        Next
        ' XLG_WI_COL covers row 1, where I1 holds slot number 1 for the Amount column.
        ws.DefinedNames.Add("XLG_WI_COL", sheetName & "!$A$1:$Z$1")
        For n = 1 To levels
            ' One group-by name per level, starting at E: level 1 is Region, level 2 Product and
            ' level 3 Account.
            ws.DefinedNames.Add("XLGENIE_GROUPBY" & n, Whole(sheetName, 4 + n))
        Next
        For Each named In {("XLGENIE_ID_COL", 4), ("XLGENIE_FIRST_VISIBLE_COL", 8), ("XLGENIE_FIRST_MEASURE_COL", 9)}
            ws.DefinedNames.Add(named.Item1, Whole(sheetName, named.Item2))
        Next
        For Each named In {("XLGENIE_COLUMNHEADINGS_ROW", 2), ("XLGENIE_DATAROW_TEMPLATE_ROW", 3), ("XLGENIE_DATASTART_ROW", 5)}
            ' These three names cover whole rows: headings in row 2, the template in row 3 and
            ' data from row 5.
            ws.DefinedNames.Add(named.Item1, sheetName & "!$" & named.Item2 & ":$" & named.Item2)
        Next
        ' The source names point at the data sheet's ID and Region columns.
        ws.DefinedNames.Add("XLGENIE_SOURCE_ID_COL", "Data!$A:$A")
        ws.DefinedNames.Add("XLGENIE_SOURCE_MAINGROUPBY_COL", "Data!$B:$B")
        ws.Cell(1, 9).Value = 1
        ws.Cell(2, 8).Value = "Label"
        ws.Cell(2, 9).Value = "Amount"
        ' The template row has levels 0, so it gets formulas in every column from E to H.
        DataRow(ws, 3, 0)
        Dim data = xl.Worksheet("Data")
        ' Reads each data row as text with the ID first. The range starting at 2 with count last-1
        ' covers rows 2 through the last used row.
        Dim rows = Enumerable.Range(2, data.LastRowUsed().RowNumber() - 1).Select(
            Function(r) Enumerable.Range(1, Columns.Length).Select(Function(c) data.Cell(r, c).Value.ToString()).ToArray())
        ' Only the given IDs are placed, so any ID left out acts as a source row the report does
        ' not have yet.
        AddGroups(ws, rows.Where(Function(x) ids.Contains(x(0))), 1, levels, 5)
        Return xl
    End Function

    ''' <summary>
    ''' A whole column; but the sign and factor columns, which formulas multiply by, only rows 1-60:
    ''' ClosedXML works a name in arithmetic over all its cells (it does not intersect it with the row).
    ''' </summary>
    Private Shared Function Whole(sheetName As String, column As Integer) As String
        Dim letter = XLHelper.GetColumnLetterFromNumber(column)
        ' Columns 2 and 3 (B and C) are limited to rows 1-60, and every other column spans whole.
        ' For example, Whole("R", 3) gives R!$C$1:$C$60 and Whole("R", 5) gives R!$E:$E.
        Return sheetName & "!$" & letter & If(column < 4 And column > 1, "$1:$" & letter & "$60", ":$" & letter)
    End Function

    ''' <summary>A data row's sign, factors and formulas; the group-by cells of its levels stay empty.</summary>
    Private Shared Sub DataRow(ws As IXLWorksheet, r As Integer, levels As Integer)
        ws.Cell(r, 2).Value = 1
        ' The factor text is one 4-character factor followed by its '|' separator.
        ws.Cell(r, 3).Value = "1.00|"
        ' The group-by columns of the placed levels stay empty, because the header above shows the
        ' group. With one level, only Product, Account and Label get lookup formulas.
        For c = 5 + levels To 8
            ws.Cell(r, c).FormulaA1 = "=INDEX(Data!" & Columns(c - 4) & ",MATCH(ID,Data!ID,0),1)"
        Next
        ws.Cell(r, 9).FormulaA1 = AmountFormula
        ' The Amount cell's left and right borders form the sides of the group's box.
        ws.Cell(r, 9).Style.Border.SetLeftBorder(XLBorderStyleValues.Thin).Border.SetRightBorder(XLBorderStyleValues.Thin)
    End Sub

    ''' <summary>Header rows (bold, the group's subtotal) with their groups or data rows below, boxed.</summary>
    Private Shared Function AddGroups(ws As IXLWorksheet, rows As IEnumerable(Of String()), level As Integer, levels As Integer, r As Integer) As Integer
        ' Groups are sorted by key, so North comes before South, and A before B within a region.
        For Each g In rows.GroupBy(Function(x) x(level)).OrderBy(Function(x) x.Key)
            Dim header = r
            ' A header sits one outline level above the rows it heads, and data rows sit at the
            ' deepest level.
            ws.Row(r).OutlineLevel = level - 1
            ws.Row(r).Style.Font.Bold = True
            ws.Cell(r, 2).Value = 1
            ' The renderer's indented description: a level-2 key reads "  A" and a level-3 key "
            ' Costs".
            ws.Cell(r, 8).Value = ExcelReportRenderer.GetGroupingDescIndented(g.Key, level)
            r += 1
            If level < levels Then
                ' The recursion returns the next free row, so the header's subtotal below can end
                ' one row above it.
                r = AddGroups(ws, g, level + 1, levels, r)
            Else
                For Each x In g.OrderBy(Function(y) y(0))
                    DataRow(ws, r, levels)
                    ws.Cell(r, 1).Value = x(0)
                    ws.Cell(r, 4).Value = x(0)
                    ws.Row(r).OutlineLevel = levels
                    r += 1
                Next
                ' Draws the thin box around the data rows of column I.
                ws.Range(header + 1, 9, r - 1, 9).Style.Border.OutsideBorder = XLBorderStyleValues.Thin
            End If
            ' The subtotal covers every row under the header up to the group's end. SUBTOTAL(9, …)
            ' skips nested subtotals, so nothing is counted twice. With one level, North's data
            ' rows 6-8 give =SUBTOTAL(9,I6:I8) in row 5.
            ws.Cell(header, 9).FormulaA1 = "=SUBTOTAL(9,I" & (header + 1) & ":I" & (r - 1) & ")"
        Next
        Return r
    End Function

    ''' <summary>
    ''' Saves under a new temp name and opens it through CreateObject, so every test uses the
    ''' late-bound object model.
    ''' </summary>
    Private Shared Function Open(xl As XLWorkbook) As Object
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        xl.SaveAs(path)
        Return CreateObject("Excel.Application").Workbooks.Open(path)
    End Function

    Private Shared Function ReportSheet(levels As Integer, rows As Object()(), ParamArray ids As String()) As Object
        Return Open(WithReport(DataBook(rows), "Report", levels, ids)).Worksheets("Report")
    End Function

    ''' <summary>From the data start row down: "outline level:hidden ID:first visible text" per row.</summary>
    Private Shared Function Layout(sheet As Object) As String()
        ' The last used row is the row number of the used range's last row.
        Dim last As Integer = sheet.UsedRange.Rows(sheet.UsedRange.Rows.Count).Row
        ' Reads from row 5, the first data row, down to the last used row.
        Return Enumerable.Range(5, last - 4).Select(Function(r) CStr(sheet.Rows(r).OutlineLevel & ":" & sheet.Cells(r, 1).Value & ":" & sheet.Cells(r, 8).Value)).ToArray()
    End Function

    Private Shared Function Definition(groupBy As String(), ParamArray measures As String()) As ReportDefinition
        Dim report As New ReportDefinition()
        For Each name In {"Region", "Product", "Account", "Label"}
            ' Left columns are Region, Product and Account at width 0, then Label at width 20.
            report.AddLeftColumn(New ReportColumn With {.Name = name, .Width = If(name = "Label", "20", "0")})
        Next
        For Each name In groupBy
            report.AddGroupByColumn(New ReportColumn With {.Name = name})
        Next
        For Each name In measures
            report.AddMeasureColumn(New ReportColumn With {.Name = name, .Width = "12"})
        Next
        Return report
    End Function

    Private Shared Function DataColumnSet(book As Object) As ColumnSet
        Dim columnSet As New ColumnSet(book, "Data")
        ' The first data column, ID, becomes the identifier that the report's lookups match on.
        columnSet.AddIdentifierColumn(columnSet.DataColumns(0))
        Return columnSet
    End Function

    <Fact>
    Public Sub RenderColumnsOrdersTheColumnsAndBuildsTheirFormulas()
        Dim book = Open(DataBook(Source))
        ' With the fourth argument True, the Amount formula includes the what-if factor; the next
        ' test passes False and gets none.
        Dim layout As New RenderColumns(book.Worksheets("Data"), Definition({"Region"}, "Amount"), DataColumnSet(book), True, False)

        Assert.Equal({"XLGENIE_HIDDENID", "XLG_SC", "XLG_WIF_PRM"}.Concat(Columns), layout.ColumnList.Select(Function(c) c.NamedRangeName))
        ' The three leading helper columns are hidden.
        Assert.Equal({True, True, True, False, False, False, False, False, False}, layout.ColumnList.Select(Function(c) c.Hidden))
        ' The widths come out as 0 for the helper and zero-width left columns, and -1 for Label
        ' and Amount, even though the definition gave 20 and 12.
        Assert.Equal({0, 0, 0, 0, 0, 0, 0, -1, -1}, layout.ColumnList.Select(Function(c) CInt(c.Width)))
        Assert.Equal({"RawText", "StaticValue", "StaticValue", "RawText", "RawTextXREF", "RawTextXREF", "RawTextXREF", "RawTextXREF", "RawNumber"},
                     layout.ColumnList.Select(Function(c) c.ColType.ToString()))
        ' The identifier, the first group-by, the first visible and the first measure columns land
        ' at 4, 5, 8 and 9, as the report layout above puts them.
        Assert.Equal({4, 5, 8, 9}, {layout.IdentifierColumn, layout.GroupByColumnForLevel(1), layout.FirstVisibleColumn, layout.FirstMeasureColumn}.Select(Function(c) CInt(c.ColumnNumber)))
        ' The sign column's value is 1, and the factor column's is "1.00|".
        Assert.Equal({"1", "1.00|"}, layout.ColumnList.Skip(1).Take(2).Select(Function(c) c.Value))
        Assert.Equal(AmountFormula, layout.ColumnList.Last().ValueCalc)
        ' Only the measure column is subtotalled.
        Assert.Equal({"Amount"}, layout.SubtotalledColumns.Select(Function(c) c.NamedRangeName))
    End Sub

    <Fact>
    Public Sub RenderColumnsSignsAVarianceOnceAndWithoutWhatIfsBySignAlone()
        Dim book = Open(DataBook(Source))
        Dim columnSet = DataColumnSet(book)
        ' Each calc column joins the set before its calculation is set. Var refers to Twice by
        ' name and is the only variance column.
        For Each calc In {("Twice", "Amount*2"), ("Var", "Amount-Twice")}
            Dim column = columnSet.GetNewCalcColumn()
            columnSet.AddCalculatedColumn(column)
            column.Name = calc.Item1
            column.IsVariance = calc.Item1 = "Var"
            column.Calculation = calc.Item2
        Next
        Dim layout As New RenderColumns(book.Worksheets("Data"), Definition({"Region"}, "Amount", "Var"), columnSet, False, False)

        ' Without what-ifs, Amount is just sign times lookup. Var substitutes Twice's formula in
        ' brackets, and its single '-' in front of XLG_SC is where the variance is signed, once.
        Assert.Equal({"=XLG_SC*(INDEX(Data!Amount,MATCH(ID,Data!ID,0),1))", "-XLG_SC*(Amount-(Amount*2))"},
                     layout.ColumnList.Skip(layout.FirstMeasureColumn.ColumnNumber - 1).Select(Function(c) c.ValueCalc))
    End Sub

    <Fact>
    Public Sub ReportSheetInfoListsTheMainGroups()
        Dim sheet = ReportSheet(2, Source, "1", "2", "3", "4", "5")
        ' The groups are the level-1 headers, in sheet order.
        Assert.Equal({"North", "South"}, New ReportSheetInfo(sheet).Groups)
        ' The data sheet has no report names, so reading it as a report throws.
        Assert.ThrowsAny(Of Exception)(Function() New ReportSheetInfo(sheet.Parent.Worksheets("Data")))
    End Sub

    ''' <summary>
    ''' Subtotals rows 10 on (ID in idColumn; region, product, account, amount in C-F), by default
    ''' N A 10, N A 20, N B 5, S A 7, grouped by groupBy.
    ''' </summary>
    Private Shared Function Subtotalled(position As CustomExcelSubtotaller.SubtotalPosition, groupBy As Long(),
                                        Optional rows As Object()() = Nothing, Optional idColumn As Integer = 1) As String()
        ' By default the fourth column is empty, so the account cells stay blank.
        rows = If(rows, {New Object() {"N", "A", Nothing, 10}, New Object() {"N", "A", Nothing, 20}, New Object() {"N", "B", Nothing, 5}, New Object() {"S", "A", Nothing, 7}})
        Dim xl As New XLWorkbook()
        Dim ws = xl.Worksheets.Add("Sheet1")
        For r = 1 To rows.Length
            ' The ID goes in idColumn; region, product, account and amount go in C, D, E and F.
            ws.Cell(9 + r, idColumn).Value = r
            For c = 3 To 6
                ws.Cell(9 + r, c).Value = XLCellValue.FromObject(rows(r - 1)(c - 3))
            Next
        Next
        Dim sheet = Open(xl).Worksheets(1)
        ' Subtotals rows 10 to 9+n, grouping by the given columns in order (3 is region in C, 4 is
        ' product in D), and sums column 6.
        Call New CustomExcelSubtotaller().Subtotal(sheet, 10, 9 + rows.Length, groupBy, position, {6L})
        Dim last As Integer = sheet.UsedRange.Rows(sheet.UsedRange.Rows.Count).Row
        ' No column is added: the used range still ends at F.
        Assert.Equal(6, sheet.UsedRange.Column + sheet.UsedRange.Columns.Count - 1)
        ' Each row reads "outline ID region product formula value"; an empty cell leaves a double
        ' space.
        Return Enumerable.Range(10, last - 9).Select(Function(r) String.Join(" ", sheet.Rows(r).OutlineLevel, sheet.Cells(r, idColumn).Value,
            sheet.Cells(r, 3).Value, sheet.Cells(r, 4).Value, sheet.Cells(r, 6).Formula, sheet.Cells(r, 6).Value)).ToArray()
    End Function

    <Fact>
    Public Sub SubtotalPutsHeaderRowsAboveTheirGroups()
        ' With headers on top, each region gets a header inserted above it. So N's three rows move
        ' to 11-13, S's header lands at 14, and its row moves to 15.
        Dim byRegion = {"1  N  =SUBTOTAL(9,F11:F13) 35", "2 1 N A 10 10", "2 2 N A 20 20", "2 3 N B 5 5", "1  S  =SUBTOTAL(9,F15:F15) 7", "2 4 S A 7 7"}
        Assert.Equal(byRegion, Subtotalled(CustomExcelSubtotaller.SubtotalPosition.Top, {3}))
        ' The same when the used range starts right of column A.
        Assert.Equal(byRegion, Subtotalled(CustomExcelSubtotaller.SubtotalPosition.Top, {3}, idColumn:=2))
        ' With two levels, each region header spans its product headers and their rows, so N's
        ' subtotal ends at F15.
        Assert.Equal({"1  N  =SUBTOTAL(9,F11:F15) 35", "2   A =SUBTOTAL(9,F12:F13) 30", "3 1 N A 10 10", "3 2 N A 20 20", "2   B =SUBTOTAL(9,F15:F15) 5",
                      "3 3 N B 5 5", "1  S  =SUBTOTAL(9,F17:F18) 7", "2   A =SUBTOTAL(9,F18:F18) 7", "3 4 S A 7 7"},
                     Subtotalled(CustomExcelSubtotaller.SubtotalPosition.Top, {3, 4}))
        ' A third-level group ends where an outer group ends, though its product and account go on.
        Assert.Equal({"1  N  =SUBTOTAL(9,F11:F16) 30", "2   A =SUBTOTAL(9,F12:F13) 10", "3    =SUBTOTAL(9,F13:F13) 10", "4 1 N A 10 10",
                      "2   B =SUBTOTAL(9,F15:F16) 20", "3    =SUBTOTAL(9,F16:F16) 20", "4 2 N B 20 20", "1  S  =SUBTOTAL(9,F18:F22) 12",
                      "2   B =SUBTOTAL(9,F19:F22) 12", "3    =SUBTOTAL(9,F20:F20) 5", "4 3 S B 5 5", "3    =SUBTOTAL(9,F22:F22) 7", "4 4 S B 7 7"},
                     Subtotalled(CustomExcelSubtotaller.SubtotalPosition.Top, {3, 4, 5},
                                 {New Object() {"N", "A", "Sales", 10}, New Object() {"N", "B", "Sales", 20}, New Object() {"S", "B", "Sales", 5}, New Object() {"S", "B", "Costs", 7}}))
    End Sub

    <Fact>
    Public Sub SubtotalPutsBottomSubtotalsOnTheirOwnRows()
        ' With subtotals at the bottom, the data stays at rows 10-12 and N's subtotal is inserted
        ' at 13, which pushes S's row down to 14.
        Assert.Equal({"2 1 N A 10 10", "2 2 N A 20 20", "2 3 N B 5 5", "1  N  =SUBTOTAL(9,F10:F12) 35", "2 4 S A 7 7", "1  S  =SUBTOTAL(9,F14:F14) 7"},
                     Subtotalled(CustomExcelSubtotaller.SubtotalPosition.Bottom, {3}))
        ' With two levels at the bottom, each product subtotal follows its rows, and the region
        ' subtotal follows them all, ranging over both.
        Assert.Equal({"3 1 N A 10 10", "3 2 N A 20 20", "2   A =SUBTOTAL(9,F10:F11) 30", "3 3 N B 5 5", "2   B =SUBTOTAL(9,F13:F13) 5",
                      "1  N  =SUBTOTAL(9,F10:F14) 35", "3 4 S A 7 7", "2   A =SUBTOTAL(9,F16:F16) 7", "1  S  =SUBTOTAL(9,F16:F17) 7"},
                     Subtotalled(CustomExcelSubtotaller.SubtotalPosition.Bottom, {3, 4}))
    End Sub

    <Fact>
    Public Sub RefreshDataMovesNewSourceRowsIntoTheirGroups()
        ' ID 6 belongs to North but is not yet on the sheet.
        Dim sheet = ReportSheet(1, Plus(New Object() {"6", "North", "C", "Costs", "six", 8}), "1", "2", "3", "4", "5")
        Dim handler As New RefreshDataHandler(sheet)
        handler.RefreshData()

        Assert.Equal(RefreshDataHandler.RefreshResultTypes.DataChanged, handler.RefreshResult)
        ' Row six is added at the end of North's data rows, and the South block moves down one
        ' row.
        Assert.Equal({"1::North", "2:1:one", "2:2:two", "2:5:five", "2:6:six", "1::South", "2:3:three", "2:4:four"}, Layout(sheet))
        ' North's subtotal grows to I6:I9, and South's header and range each move down one row.
        Assert.Equal({"=SUBTOTAL(9,I6:I9)", "=SUBTOTAL(9,I11:I12)"}, {sheet.Range("I5").Formula, sheet.Range("I10").Formula})
        ' Excel border index 9 is the bottom edge, 8 the top and 7 the left; 1 is continuous and
        ' -4142 none. The box's bottom moves to the new last row, I9, and I8 loses it.
        Assert.Equal({1, -4142, 1, 1}, {sheet.Range("I9").Borders(9).LineStyle, sheet.Range("I8").Borders(9).LineStyle,
                                         sheet.Range("I6:I9").Borders(7).LineStyle, sheet.Range("I6").Borders(8).LineStyle})
        Dim again As New RefreshDataHandler(sheet)
        again.RefreshData()
        ' A second refresh finds nothing new and reports the data as unchanged.
        Assert.Equal(RefreshDataHandler.RefreshResultTypes.DataUnchanged, again.RefreshResult)
    End Sub

    <Fact>
    Public Sub RefreshDataAddsANewSubgroupUnderItsGroup()
        Dim sheet = ReportSheet(2, Plus(New Object() {"6", "North", "C", "Costs", "six", 8}), "1", "2", "3", "4", "5")
        Call New RefreshDataHandler(sheet).RefreshData()

        ' North has no product C yet, so a new C subgroup with its own header is added after B.
        Assert.Equal({"1::North", "2::  A", "3:1:one", "3:5:five", "2::  B", "3:2:two", "2::  C", "3:6:six",
                      "1::South", "2::  A", "3:3:three", "2::  C", "3:4:four"}, Layout(sheet))
        ' North's subtotal now reaches the new subgroup's last row, 12.
        Assert.Equal("=SUBTOTAL(9,I6:I12)", sheet.Range("I5").Formula)
        Assert.StartsWith("=SUBTOTAL(9,I12", sheet.Range("I11").Formula)
        ' The new header row is bold, and its data row is not.
        Assert.Equal({True, False}, {sheet.Range("H11").Font.Bold, sheet.Range("H12").Font.Bold})
        ' The inserted data row is set in Arial 8.
        Assert.Equal({"Arial", "8"}, {sheet.Range("H12").Font.Name, CStr(sheet.Range("H12").Font.Size)})
    End Sub

    <Fact>
    Public Sub RefreshDataTakesTheFirstSourceRowAndKeepsThirdLevelGroupsWhole()
        ' ID 1 is the first data row of the source and is missing from the sheet. Refresh still
        ' finds it and places it before 2.
        Dim sheet = ReportSheet(1, Source, "2", "3", "4", "5")
        Call New RefreshDataHandler(sheet).RefreshData()
        Assert.Equal({"1::North", "2:1:one", "2:2:two", "2:5:five", "1::South", "2:3:three", "2:4:four"}, Layout(sheet))

        sheet = ReportSheet(3, Plus(New Object() {"6", "North", "C", "Costs", "six", 8}, New Object() {"7", "North", "A", "Sales", "seven", 9},
                                    New Object() {"8", "North", "C", "Sales", "eight", 4}, New Object() {"9", "North", "B", "Sales", "nine", 2},
                                    New Object() {"90", "North", "B", "Costs", "ninety", 1}), "1", "2", "3", "4", "5")
        Call New RefreshDataHandler(sheet).RefreshData()
        ' New account groups are added after the existing ones, not sorted: North B had only
        ' Sales, so ID 90's Costs group follows it.
        Assert.Equal({"1::North", "2::  A", "3::    Costs", "4:5:five", "3::    Sales", "4:1:one", "4:7:seven", "2::  B", "3::    Sales", "4:2:two", "4:9:nine",
                      "3::    Costs", "4:90:ninety", "2::  C", "3::    Costs", "4:6:six", "3::    Sales", "4:8:eight",
                      "1::South", "2::  A", "3::    Costs", "4:3:three", "2::  C", "3::    Costs", "4:4:four"}, Layout(sheet))
        ' North's subtotal spans all of its rows, 6 to 22; the B and C product subtotals span
        ' their own account headers and rows.
        Assert.Equal({"=SUBTOTAL(9,I6:I22)", "=SUBTOTAL(9,I13:I17)", "=SUBTOTAL(9,I19:I22)"}, {sheet.Range("I5").Formula, sheet.Range("I12").Formula, sheet.Range("I18").Formula})
    End Sub

    <Fact>
    Public Sub RefreshDataListsTheSourcesDistinctValuesInTheGlobalNames()
        ' The sixth region contains quote marks, to test how the global name's text escapes them.
        Dim book = Open(WithReport(DataBook(Plus(New Object() {"6", "Sea ""Coast""", "A", "Sales", "six", 1})), "Report", 1, "1", "2", "3", "4", "5"))
        Dim columnSet As New ColumnSet(book, "Data")
        columnSet.GlobalReportVariables = {New ReportVariable With {.Name = "@@GLOBAL_REGIONS", .Calculation = "DISTINCTLIST($$SOURCE.Region, ', ')"}}
        columnSet.Save()
        Call New RefreshDataHandler(book.Worksheets("Report")).RefreshData()

        ' The distinct regions appear in source order. Each quote is doubled once inside the
        ' formula's text constant and doubled again in this VB literal.
        Assert.Equal("=""North, South, Sea """"Coast""""""", book.Names("XLGENIE_GLOBAL_REGIONS").Value)
    End Sub

    <Fact>
    Public Sub RemoveDeletedDataDeletesTheRowsWhoseIDLeftTheSource()
        Dim sheet = ReportSheet(1, Source, "1", "2", "3", "4", "5")
        ' Sheet row 6 holds ID 5, because row 1 is the headings.
        sheet.Parent.Worksheets("Data").Rows(6).Delete()
        Dim handler As New RefreshDataHandler(sheet)
        ' The deletion is found before anything is removed.
        Assert.True(handler.HasDeletedData)
        handler.RemoveDeletedData()

        Assert.Equal({"1::North", "2:1:one", "2:2:two", "1::South", "2:3:three", "2:4:four"}, Layout(sheet))
        ' North's subtotal shrinks to the two rows left.
        Assert.Equal("=SUBTOTAL(9,I6:I7)", sheet.Range("I5").Formula)
        Assert.False(New RefreshDataHandler(sheet).HasDeletedData)
    End Sub

    <Fact>
    Public Sub RefreshDataTakesOnlyTheAccountsOfTheSheetsReportingTreeUnit()
        ' A new temp folder serves as the repos path for the tree file.
        Dim repos = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim tree As New ReportTreeEntity With {.ID = "ALL"}
        ' The unit SALES has rule "S" and company South; the sheet is set to this tree and unit
        ' below.
        tree.AddChild(New ReportTreeEntity With {.ID = "SALES", .BusinessRule = "S", .CompanyCode = "South"})
        tree.Save(IO.Path.Combine(repos, "ReportTrees", "tree.xml"))
        ' With no company column the unit's company is not checked; its rule still applies.
        For Each companyColumn In {"Region", ""}
            Dim xl = WithReport(DataBook(Plus(New Object() {"6", "North", "C", "Costs", "six", 8}, New Object() {"7", "South", "C", "Sales", "seven", 9})),
                                "Report", 1, "1", "2", "3", "4", "5")
            xl.DefinedNames.Add("ENG_BI_REPOS_PATH", """" & repos & """")
            xl.Worksheet("Report").DefinedNames.Add("XLGENIE_REPTREE_FILENAME", """tree.xml""")
            xl.Worksheet("Report").DefinedNames.Add("XLGENIE_REPTREE_UNIT_ID", """SALES""")
            Dim book = Open(xl)
            ' The match rule applies to Account, with Region as the company column in the first
            ' run and none in the second.
            Call New ReportTreeInfo(book, "Account", companyColumn, {}, "Label").Save()
            Dim sheet = book.Worksheets("Report")
            Call New RefreshDataHandler(sheet).RefreshData()

            ' Only ID 7 is added in both runs, and 6 is not. The rows already on the sheet stay,
            ' whatever their account.
            Assert.Equal({"1::North", "2:1:one", "2:2:two", "2:5:five", "1::South", "2:3:three", "2:4:four", "2:7:seven"}, Layout(sheet))
        Next
    End Sub

    <Fact>
    Public Sub RefreshWorkbookDataRefreshesTheVisibleReportsOnly()
        Dim ids = {"1", "2", "3", "4", "5"}
        ' Two report sheets over the same data, one of them hidden before the book is opened.
        Dim xl = WithReport(WithReport(DataBook(Plus(New Object() {"6", "North", "C", "Costs", "six", 8})), "Report", 1, ids), "Hidden", 1, ids)
        xl.Worksheet("Hidden").Hide()
        Dim book = Open(xl)
        Call New WorkbookDataRefresher(book).RefreshWorkbookData()

        Assert.Contains("2:6:six", Layout(book.Worksheets("Report")))
        Assert.DoesNotContain("2:6:six", Layout(book.Worksheets("Hidden")))
    End Sub

    <Fact>
    Public Sub WhatIFAnalyzerWritesTheFactorsOfAGroupsDataRows()
        Dim sheet = ReportSheet(1, Source, "1", "2", "3", "4", "5")
        Dim analyzer As New WhatIFAnalyzer(sheet)
        ' Amount is the only analysable column, at what-if slot 1.
        Assert.Equal({"Amount:1"}, analyzer.AnalyzableColumns.Select(Function(c) c.Description & ":" & c.Column))
        ' Each group gives its header row, first data row and last data row: North 5, 6-8 and
        ' South 9, 10-11.
        Assert.Equal({"North:5:6:8", "South:9:10:11"}, analyzer.AnalyzableGroups.Select(Function(g) String.Join(":", g.Description, g.GroupRow, g.DataStartRow, g.DataEndRow)))

        ' A 15 percent change on North's Amount writes 1.15 into slot 1 of each of North's data
        ' rows.
        Assert.True(analyzer.WhatIFAnalyzeGroupColumn(analyzer.AnalyzableGroups(0), analyzer.AnalyzableColumns(0), 15))
        ' A -20 percent change on the whole South group writes 0.80 into both slots of each data
        ' row's text.
        Assert.True(analyzer.WhatIFAnalyzeGroup(analyzer.AnalyzableGroups(1), -20))
        ' The header rows, 5 and 9, keep empty factor text.
        Assert.Equal({"", "1.15|", "1.15|", "1.15|", "", "0.80|0.80", "0.80|0.80"}, Enumerable.Range(5, 7).Select(Function(r) "" & sheet.Cells(r, 3).Value))
        ' -4105 is Excel's automatic calculation mode, which is where the analyzer leaves it.
        Assert.Equal(-4105, sheet.Application.Calculation)
    End Sub

    <Fact>
    Public Sub WhatIFAnalyzerKeepsAGroupWithOneDataRow()
        Dim analyzer As New WhatIFAnalyzer(ReportSheet(1, Source, "2", "3", "4"))
        ' With IDs 2, 3 and 4, North has one data row at 6, so its first and last data rows are
        ' the same.
        Assert.Equal({"North:5:6:6", "South:7:8:9"}, analyzer.AnalyzableGroups.Select(Function(g) String.Join(":", g.Description, g.GroupRow, g.DataStartRow, g.DataEndRow)))
    End Sub

End Class
