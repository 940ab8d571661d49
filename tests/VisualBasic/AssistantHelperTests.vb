''' <summary>
''' Checks two helpers that keep state in a workbook. The mapping helper stores a mapping run as
''' custom document properties, and the workbook helper reads folders from a workbook-level
''' repos-path name. Every workbook is made through CreateObject("Excel.Application"), and TempBook
''' gives each save a new GUID file name in the temp folder, so tests never write to the same file.
''' Properties flattens a book's custom properties into a name-to-value dictionary, so one
''' Assert.Equal compares a whole set, including after a save and reopen. Mapping pairs a category
''' with its accounts in the shape SetMappings takes.
''' </summary>
Public Class AssistantHelperTests

    Private Shared Function Mapping(category As String, ParamArray accounts() As String) As KeyValuePair(Of String, List(Of String))
        Return New KeyValuePair(Of String, List(Of String))(category, accounts.ToList())
    End Function

    Private Shared Function Properties(book As Object) As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)
        For Each prop In book.CustomDocumentProperties
            ' Assigning through the indexer, rather than calling Add, means a repeated property
            ' name keeps its last value instead of throwing.
            found(prop.Name) = prop.Value
        Next
        Return found
    End Function

    Private Shared Function TempBook() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
    End Function

    <Fact>
    Public Sub SetMappingsReplacesAnEarlierRun()
        Dim book = CreateObject("Excel.Application").Workbooks.Add()
        Dim helper As New MappingHelper()
        helper.SetMappings(book, "OldFrom", "OldTo", {Mapping("A", "1"), Mapping("B", "2")}.ToList())
        helper.SetMappings(book, "Account", "Category", {Mapping("Cash", "1000|01", "1010|01")}.ToList())

        Dim props = Properties(book)
        ' Four entries means the second run replaced the first completely: two column names, one
        ' category item and one piece of account text, with none of the A and B entries left.
        Assert.Equal(4, props.Count)
        Assert.Equal("Account", props("EvdaviaMapper_MapColumnName"))
        Assert.Equal("Category", props("EvdaviaMapper_NewColumnMappedName"))
        ' A category item is a GUID and the category name joined by "<|>". That same GUID then
        ' prefixes every account line in the account text.
        Dim guidAndCategory = props("EvdaviaMapper_CategoryItem1").Split({"<|>"}, StringSplitOptions.None)
        Assert.Equal("Cash", guidAndCategory(1))
        Dim line = guidAndCategory(0) & "<-!----!---!-->"
        ' Each account gets its own line made of the GUID, the 15-character separator and the
        ' account, and the lines are joined by vbCrLf.
        Assert.Equal(line & "1000|01" & vbCrLf & line & "1010|01", props("ExcelGenieAccountCategories0"))
        book.SaveAs(TempBook())
        Assert.Equal(props, Properties(CreateObject("Excel.Application").Workbooks.Open(book.FullName)))
    End Sub

    <Fact>
    Public Sub SetMappingsCutsLongTextIntoPiecesThatJoinUpExactly()
        ' A GUID, the 15-character separator and 713 characters make 764: two pieces of 255 and a
        ' tail of exactly 254.
        Dim book = CreateObject("Excel.Application").Workbooks.Add()
        Dim account As New String("7"c, 713)
        Call New MappingHelper().SetMappings(book, "Account", "Category", {Mapping("Cash", account)}.ToList())

        Dim props = Properties(book)
        Dim pieces = Enumerable.Range(0, 3).Select(Function(i) props("ExcelGenieAccountCategories" & i)).ToList()
        Assert.Equal(255, pieces(0).Length)
        ' Splitting at the first '<' keeps only the GUID. The pieces must join back to GUID,
        ' separator and account exactly, so nothing is lost or added at the two cuts.
        Assert.Equal(props("EvdaviaMapper_CategoryItem1").Split("<"c)(0) & "<-!----!---!-->" & account, String.Concat(pieces))
    End Sub

    <Fact>
    Public Sub WorkbookHelperTakesPathsFromTheReposName()
        Dim path = TempBook()
        Using made As New XLWorkbook()
            made.Worksheets.Add("Data")
            made.DefinedNames.Add("ENG_BI_REPOS_PATH", """C:\Repos""")
            made.SaveAs(path)
        End Using
        Dim app = CreateObject("Excel.Application")
        Dim book = app.Workbooks.Open(path)
        Dim helper As New WorkbookHelper()

        Assert.Equal("C:\Repos\", helper.GetMetaDataPath(book))
        Assert.Equal("C:\Repos\ReportTrees\", helper.GetReportingTreesPath(book))
        Assert.True(helper.DoesNameExist("ENG_BI_REPOS_PATH", book))
        Assert.False(helper.DoesNameExist("ENG_BI_LBI", book))
        ' A new workbook has no repos-path name, so the path lookup throws instead of returning an
        ' empty path.
        Assert.Throws(Of Exception)(Function() helper.GetMetaDataPath(app.Workbooks.Add()))
    End Sub
End Class
