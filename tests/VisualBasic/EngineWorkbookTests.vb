''' <summary>The engine's workbook jobs, each on a data workbook that the test makes.</summary>
Public Class EngineWorkbookTests

    <Fact>
    Public Sub ColumnSetKeepsItsColumnsInTheWorkbookAndInAFile()
        Dim book = DataBook()
        ' A freshly made data book holds no saved column set.
        Assert.False(ColumnSet.ExistsInWorkbook(book))
        ' Built from sheet "Data", the set has one data column for each heading.
        Dim columns As New ColumnSet(book, "Data")
        Assert.Equal(Headings, columns.DataColumns.Select(Function(c) c.Name))

        ' Amount already exists as a heading. The reload below shows one Amount column with alias
        ' Amt, so the update is matched to the existing column by name and adds nothing.
        Dim amount = columns.GetNewDataColumn()
        amount.Name = "Amount"
        amount.AliasName = "Amt"
        columns.UpdateDataColumn(amount)
        Dim entity = columns.DataColumns(1)
        ' The second data column, Entity, becomes the identifier column.
        columns.AddIdentifierColumn(entity)
        Dim half = columns.GetNewCalcColumn()
        half.Name = "Half"
        half.AliasName = "H"
        ' The calc column joins the set before its Calculation is set. Setting it checks each name
        ' it uses against the set's columns.
        columns.AddCalculatedColumn(half)
        half.Calculation = "Amount*2"
        ' Qty is no column of the set, and the exception message names it.
        Dim badCalc = Assert.Throws(Of ColumnCalculationInvalidException)(Sub() half.Calculation = "Amount/Qty")
        Assert.Contains("Invalid column(s) Qty", badCalc.Message)
        ' Half's calculation refers to Amount, and deleting Amount throws.
        Assert.Throws(Of Exception)(Sub() columns.DeleteDataColumn(amount))
        ' A fresh column with Half's name and alias replaces the stored calculation; the reload
        ' below reads Amount/2.
        Dim halfUpdated = columns.GetNewCalcColumn()
        halfUpdated.Name = "Half"
        halfUpdated.AliasName = "H"
        halfUpdated.Calculation = "Amount/2"
        columns.UpdateCalcColumn(halfUpdated)
        ' The first heading, which no calculation uses, can be deleted.
        columns.DeleteDataColumn(columns.DataColumns(0))
        ' Save writes the set into the workbook. The copy saved next is then reopened to check
        ' that the set survives as a file.
        columns.Save()

        Dim folder = IO.Path.GetDirectoryName(book.FullName)
        book.SaveAs(IO.Path.Combine(folder, "Copy.xlsx"))
        Dim reopened = Open(IO.Path.Combine(folder, "Copy.xlsx"))
        Assert.True(ColumnSet.ExistsInWorkbook(reopened))
        Dim loaded As New ColumnSet()
        loaded.LoadFromWorkbook(reopened)
        Assert.Equal({"Entity", "Period", "Amount"}, loaded.DataColumns.Select(Function(c) c.Name))
        Assert.Equal("Amt", loaded.DataColumns(2).AliasName)
        Assert.Equal("Entity", loaded.IdentifierColumns.Single().Name)
        Assert.Equal("Amount/2", loaded.CalcColumns.Single().Calculation)

        ' These deletes come after the workbook save, so they appear only in the XML that
        ' SaveToFile writes beside the workbook, named from the book's name plus "_columnset.xml".
        columns.DeleteIdentifierColumn(entity)
        columns.DeleteCalcColumn(halfUpdated)
        columns.SaveToFile()
        Dim fromFile As New ColumnSet()
        fromFile.LoadFromFile(IO.Path.Combine(folder, "Book_columnset.xml"))
        ' The file shows the later state: no identifier or calc columns, and three data columns.
        Assert.Equal({0, 0, 3}, {fromFile.IdentifierColumns.Length, fromFile.CalcColumns.Length, fromFile.DataColumns.Length})
    End Sub

    <Fact>
    Public Sub OldColumnSetManagerKeepsColumnsOnTheStorageSheet()
        Dim book = DataBook()
        gBIWorkbook = book
        ' The manager is made through ExcelBI on sheet "Data", while the global workbook points at
        ' this book.
        Dim manager = New ExcelBI(book, "Data").GetColumnSetManager
        Dim raw = manager.RawColumns
        Assert.Equal(Headings, raw.Select(Function(c) c.Name))
        ' Arguments are a raw column, an alias, a description, then an optional order and tag. The
        ' checks below show Amount stored with order 2 and tag "money".
        manager.AddDataColumn(raw(0), "Reg", "Region shown")
        manager.AddDataColumn(raw(3), "Amt", "Amount shown", 2, "money")
        ' The calculation names the alias Amt, not the column name, which is why it is parsed in
        ' alias mode.
        manager.AddCalculatedColumn("Half", "Half shown", "Amt/2", 3)
        Assert.True(manager.ParseCalculation("Amt/2", ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnAlias).Success)

        Dim stored = manager.ColumnSet
        ' The stored set keeps the order in which columns were added.
        Assert.Equal({"Reg", "Amt", "Half"}, stored.Select(Function(c) c.AliasName))
        Assert.Equal({"Amount", "Amount shown", "2", "money"}, {stored(1).Name, stored(1).Description, CStr(stored(1).ColumnSetOrder), stored(1).CustomTag})
        stored(2).Description = "Half of it"
        ' The update changes only the description; the calculation read back afterwards is still
        ' Amt/2.
        manager.UpdateColumn(stored(2))
        manager.DeleteColumn(stored(0))
        stored = manager.ColumnSet
        Assert.Equal({"Amt", "Half"}, stored.Select(Function(c) c.AliasName))
        Assert.Equal({"Half of it", "Amt/2"}, {stored(1).Description, DirectCast(stored(1), CalcColumn).Calculation})
        ' The set is kept on a sheet named BIStorage, with "columnset" in A1.
        Assert.Equal("columnset", book.Worksheets("BIStorage").Cells(1, 1).Value)
    End Sub

    <Fact>
    Public Sub RowGroupSetGroupsTheValuesOfAColumnAndFiltersThemForAReport()
        Dim book = DataBook()
        ' The data groups are the distinct values of Region, in the order they first appear.
        Dim groups As New RowGroupSet(book, "Data", "Region")
        Assert.Equal({"North", "South", "East"}, groups.DataGroups.Select(Function(g) g.Name))
        groups.AddDataGroup(New DataGroup With {.ID = "West", .Name = "West"})
        ' The delete is given a group with no ID and still removes West, so groups are matched by
        ' name here.
        groups.DeleteDataGroup(New DataGroup With {.Name = "West"})
        ' Each calc group is added before its calculation is set. TWICE and MORE refer to NS and
        ' NE, which were added earlier.
        For Each calc In {"NS=North+South", "NE=North-East", "TWICE=NS*2", "MORE=NE+1"}
            Dim group As New CalcGroup With {.ID = calc.Split("="c)(0), .Name = calc.Split("="c)(0)}
            groups.AddCalculatedGroup(group)
            group.Calculation = calc.Split("="c)(1)
        Next
        ' West was deleted, so a calculation that names it is invalid.
        Assert.Throws(Of GroupCalculationInvalidException)(Sub() groups.CalcGroups(0).Calculation = "North+West")
        ' TWICE's calculation refers to NS, and deleting NS throws.
        Assert.Throws(Of Exception)(Sub() groups.DeleteCalcGroup(groups.CalcGroups(0)))
        groups.Save()

        Dim loaded As New RowGroupSet(book, "Data", "Region")
        ' After reloading, each data group has its region value as its ID.
        Assert.Equal({"North", "South", "East"}, loaded.DataGroups.Select(Function(g) g.ID))
        Assert.Equal({"North+South", "North-East", "NS*2", "NE+1"}, loaded.CalcGroups.Select(Function(g) g.Calculation))
        Dim report As New ReportDefinition()
        report.Filter.FilterColumn = "Entity"
        report.Filter.AddFilterValue(New ReportFilterValue With {.Value = "E2"})
        ' Filtering the report to entity E2 leaves only South and North, in that order, not in the
        ' set's North, South, East order.
        Assert.Equal({"South", "North"}, loaded(book, "Data", report).Select(Function(g) g.Name))
        ' Only calc groups whose parts are all present are kept: NS (North+South) and TWICE
        ' (NS*2). NE and MORE depend on East.
        Assert.Equal({"NS", "TWICE"}, loaded.ReportCalcGroups(book, "Data", report).Select(Function(g) g.ID))
    End Sub

    <Fact>
    Public Sub ReportManagerMakesCopiesListsAndDeletesReports()
        Dim book = DataBook()
        Dim manager As New ReportManager(book)
        Dim monthly = manager.GetNewReport("Monthly")
        monthly.AddLeftColumn(New ReportColumn With {.Name = "Region"})
        monthly.AddMeasureColumn(New ReportColumn With {.Name = "Amount"})
        monthly.SaveToWorkbook(book)
        ' The copy is saved separately, as Monthly was; it is not listed until saved.
        manager.CopyReport("Monthly", "Quarterly").SaveToWorkbook(book)
        Assert.Equal({"Monthly", "Quarterly"}, manager.GetReportNameList())
        ' Report names clash regardless of case, so QUARTERLY counts as taken by Quarterly.
        Assert.Throws(Of Exception)(Function() manager.CopyReport("Monthly", "QUARTERLY"))
        manager.DeleteReport("Monthly")
        ' The lookup ignores case too.
        Assert.False(manager.DoesReportExist("monthly"))
        ' A report that is already gone cannot be deleted again.
        Assert.Throws(Of Exception)(Sub() manager.DeleteReport("Monthly"))

        Dim quarterly = manager.GetExistingReport("Quarterly")
        Assert.Equal({"Region", "Amount"}, {quarterly.LeftColumns.Single().Name, quarterly.MeasureColumns.Single().Name})
        Dim file = NewPath("Quarterly.xml")
        quarterly.SaveToFile(file)
        ' Amount is now both a left column and a measure. Saving to the workbook refuses that, but
        ' the file written just before is unaffected.
        quarterly.AddLeftColumn(New ReportColumn With {.Name = "Amount"})
        Assert.Throws(Of ColumnInReportLeftAndMeasureColumnsException)(Sub() quarterly.SaveToWorkbook(book))
        Dim fromFile As New ReportDefinition()
        fromFile.LoadFromFile(file)
        ' The name comes from the file's contents, not from the file name.
        Assert.Equal({"Quarterly", "Region"}, {fromFile.Name, fromFile.LeftColumns.Single().Name})

        ' A definition saved beside the workbook is imported under the name in its file name, and the file renamed.
        Dim folder = IO.Path.GetDirectoryName(book.FullName)
        ' The heading style gets a font and no back colour; after import it is checked to still
        ' have none.
        fromFile.ReportHeadingStyle = New StyleInfo(New StyleInfoDetail With {.FontFamily = "Arial"})
        fromFile.SaveToFile(IO.Path.Combine(folder, "Book_report_Yearly.xml"))
        ' A new manager is what picks up the file placed beside the book. The save after it is
        ' needed before the book is reopened.
        manager = New ReportManager(book)
        book.Save()
        Dim reopened As New ReportManager(Open(book.FullName))
        Assert.Equal({"Quarterly", "Yearly"}, reopened.GetReportNameList())
        ' The imported file is kept under the renamed name, so it is not imported again unless it
        ' is placed again.
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "Book_xxxreport_Yearly.xml")))
        Assert.True(New StyleInfoDetail(reopened.GetExistingReport("Yearly").ReportHeadingStyle).BackColor.IsEmpty)
        ' The same file placed again is imported again, over the earlier renamed one.
        fromFile.SaveToFile(IO.Path.Combine(folder, "Book_report_Yearly.xml"))
        Assert.Equal({"Quarterly", "Yearly"}, New ReportManager(book).GetReportNameList())
        ' Only the renamed file is left: the second import replaced it, and the placed file is
        ' gone.
        Assert.Equal({IO.Path.Combine(folder, "Book_xxxreport_Yearly.xml")}, IO.Directory.GetFiles(folder, "*.xml"))
    End Sub

    <Fact>
    Public Sub ReportTreeInfoIsSavedInTheWorkbookAndLoadedBack()
        Dim book = DataBook()
        ' The arguments are the column for the match rule, the filter column, the other columns
        ' shown in design mode, and the column that describes an account. Loading needs only the
        ' book.
        Call New ReportTreeInfo(book, "Region", "Entity", {"Period", "Amount"}, "Amount").Save()
        Dim loaded As New ReportTreeInfo(book)
        Assert.Equal({"Region", "Entity", "Amount"}, {loaded.ColumnToApplyMatchRuleTo, loaded.ColumnToSimpleFilterForValue, loaded.ColumnToDescribeAccount})
        Assert.Equal({"Period", "Amount"}, loaded.OtherDisplayColumnsInDesignMode)
    End Sub

    Private Shared Function Variable(name As String, calc As String) As ReportVariable
        Return New ReportVariable With {.Name = name, .Calculation = calc}
    End Function

    <Fact>
    Public Sub VariablesAreEvaluatedOverTheDataSheetAndFillTemplates()
        Dim book = DataBook()
        ' Variables may refer to others anywhere in the list: @@NEXT and @@MONTH use @@START, and
        ' @@TOTAL uses @@NORTH.
        Dim vars = New List(Of ReportVariable) From {
            Variable("@@CONST_TITLE", "Sales"), Variable("@@START", "FIRSTVALUEOF($$SOURCE.Period)"),
            Variable("@@NEXT", "MONTHADD(@@START, 1)"), Variable("@@MONTH", "FORMATDATE(@@START, 'MMMM yyyy')"),
            Variable("@@NORTH", "SUM($$SOURCE.Amount) WHERE $$SOURCE.Region='North'"), Variable("@@TOTAL", "@@NORTH")}
        Dim values = vars.Select(Function(v) VariableEvaluator.Evaluate(book, "Data", v, vars))
        ' Dates come back as CStr of the date. One month after 31 January gives 28 February, not a
        ' March date. FORMATDATE's text starts with a space.
        Assert.Equal({"Sales", CStr(#1/31/2010#), CStr(#2/28/2010#), " January 2010", "125", "125"}, values)
        ' Each {name} is replaced by its variable's value, so the space kept by FORMATDATE makes
        ' two spaces after "in".
        Assert.Equal("Sales in  January 2010: 125", StringTemplateEvaluator.EvaluateStringTemplate(book, "Data", "{@@CONST_TITLE} in {@@MONTH}: {@@TOTAL}", vars))
    End Sub

    <Fact>
    Public Sub UnlicensedWorkbooksAreRefusedAndWorkbooksInspected()
        ' The Report sheet added here carries the ID-column name that the inspector checks below.
        Dim plain = DataBook(Sub(made) made.Worksheets.Add("Report").DefinedNames.Add("XLGENIE_ID_COL", "Report!$A:$A"))
        ' This book's two license names hold values the checker refuses, and the book is made
        ' without the raw-data columns name.
        Dim malformed = DataBook(Sub(made)
                                     made.DefinedNames.Add("ENG_BI_LBI", """$none:""")
                                     made.DefinedNames.Add("ENG_BI_TLA", """=1;2;x==""")
                                 End Sub, withRawDataCols:=False)
        ' Both books are refused, once as False from the check and once as a typed exception from
        ' the assert.
        For Each book In {plain, malformed}
            Assert.False(SecurityChecker.IsGenieAllowedForWorkbook(book))
            Assert.Throws(Of GenieWorkbookNotLicensedException)(Sub() SecurityChecker.AssertGenieAllowedForWorkbook(book))
        Next
        ' Unlicensing removes both license names, so looking up either one throws.
        WorkbookInspector.UnlicenseWorkbook(malformed)
        Assert.ThrowsAny(Of Exception)(Function() malformed.Names("ENG_BI_LBI"))
        Assert.ThrowsAny(Of Exception)(Function() malformed.Names("ENG_BI_TLA"))

        WorkbookInspector.AssertWorkbookFirstSheetValid(plain)
        ' The first-sheet check passes on the plain book and throws on the one made without the
        ' raw-data columns name.
        Assert.Throws(Of FirstWorksheetNotValidException)(Sub() WorkbookInspector.AssertWorkbookFirstSheetValid(malformed))
        ' Only the sheet carrying the ID-column name counts as generated.
        Assert.False(WorkbookInspector.WasWorksheetGeneratedByGenie(plain, "Data"))
        Assert.True(WorkbookInspector.WasWorksheetGeneratedByGenie(plain, "Report"))
        Assert.False(WorkbookInspector.DoesGenieMasterDataExist(plain))
        ' Saving a column set is enough to create the master data that the inspector looks for.
        Call New ColumnSet(plain, "Data").Save()
        Assert.True(WorkbookInspector.DoesGenieMasterDataExist(plain))
    End Sub

    <Fact>
    Public Sub VariableFaultCases()
        ' The global list is stored as a workbook name whose text is the quoted list.
        Dim book = DataBook(Sub(made) made.DefinedNames.Add("XLGENIE_GLOBAL_MY_REGIONS", """North, South, East"""))
        Dim vars = New List(Of ReportVariable) From {
            Variable("@@ROWS", "COUNTA($$SOURCE.Region)-1"), Variable("@@GLOBAL_MY REGIONS", "DISTINCTLIST($$SOURCE.Region, ', ')"),
            Variable("@@CONST_TITLE", "Sales")}
        ' A formula that is no pseudo-function is computed as it stands.
        Assert.Equal("4", VariableEvaluator.Evaluate(book, "Data", vars(0), vars))
        ' A global list is read under the name that the renderer gives it.
        Assert.Equal("North, South, East", VariableEvaluator.Evaluate(book, "Data", vars(1), vars))
        ' A placeholder is replaced in whatever case it is written.
        Assert.Equal("Sales report", StringTemplateEvaluator.EvaluateStringTemplate(book, "Data", "{@@const_Title} report", vars))
        ' A formula over a variable that uses two others gets both, and MONTHADD back to a December lands in the year before.
        vars = New List(Of ReportVariable) From {
            Variable("@@START", "FIRSTVALUEOF($$SOURCE.Period)"), Variable("@@EARLIER", "MONTHADD(@@START, -13)"), Variable("@@PRIOR", "(@@EARLIER)"),
            Variable("@@HALF", "(@@BOTH/5)"), Variable("@@BOTH", "(@@NORTH+@@SOUTH)"),
            Variable("@@NORTH", "SUM($$SOURCE.Amount) WHERE $$SOURCE.Region='North'"), Variable("@@SOUTH", "SUM($$SOURCE.Amount) WHERE $$SOURCE.Region='South'")}
        ' (@@BOTH/5) gives 35. North sums to 125 over this data, as the earlier test shows, so
        ' South contributes 50; @@BOTH, @@NORTH and @@SOUTH are all listed after @@HALF and still
        ' resolved.
        Assert.Equal("35", VariableEvaluator.Evaluate(book, "Data", vars(3), vars))
        ' The first period, 31 January 2010, minus 13 months gives 31 December 2008. Wrapped in
        ' brackets, the date comes back as its OLE serial number, not as date text.
        Assert.Equal(CStr(#12/31/2008#.ToOADate()), VariableEvaluator.Evaluate(book, "Data", vars(2), vars))
    End Sub

    <Fact>
    Public Sub ReportWithAHeaderCellIsSaved()
        Dim book = DataBook()
        Dim report = New ReportManager(book).GetNewReport("Headed")
        report.HeaderRegion = New ReportRegion()
        Dim row As New ReportRegionRow()
        row.AddCell(New ReportRegionCell With {.Value = "Sales by region"})
        report.HeaderRegion.AddRow(row)
        report.SaveToWorkbook(book)
        Dim cell = New ReportManager(book).GetExistingReport("Headed").HeaderRegion.Rows.Single().Cells.Single()
        ' A plain text cell comes back from the saved report with value type Text.
        Assert.Equal({"Sales by region", "Text"}, {cell.Value, cell.ValueType.ToString()})
    End Sub

End Class
