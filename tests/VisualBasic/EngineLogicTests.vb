Imports ErrorType = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType

''' <summary>
''' Tests of the engine's parsers and text helpers that need no workbook: expression checks, column
''' and group lookups, style text, IDs, scrambling, variable formulas and range batching.
''' </summary>
Public Class EngineLogicTests

    ''' <summary>
    ''' Parses with four operators and two known operands. It first asserts that Success agrees with
    ''' an empty error list, then turns each error into "Type:Data", so a test compares whole error
    ''' lists as plain strings.
    ''' </summary>
    Private Shared Function Errors(ByVal expression As String) As String()
        Dim parser As New ExpressionParser(New List(Of String) From {"+", "-", "*", "/"}, New List(Of String) From {"Sales", "Cost"})
        Dim result = parser.Parse(expression)
        Assert.Equal(result.Errors.Count = 0, result.Success)
        Return result.Errors.Select(Function(e) e.Type.ToString() & ":" & e.ErrorData).ToArray()
    End Function

    <Fact>
    Public Sub ExpressionParserReportsBracketOperandAndCharacterErrors()
        Assert.Empty(Errors("(Sales - Cost) * -2 / (Cost)"))
        ' For unclosed brackets the error data is a count: two '(' and no ')' gives 2.
        Assert.Equal({"MissingClosingBrackets:2"}, Errors("((Sales-Cost"))
        ' '.' is not an allowed character, so a decimal is rejected, while whole numbers such as
        ' the -2 above pass.
        Assert.Equal({"InvalidCharacter:."}, Errors("Sales*1.5"))
        ' One ')' too many is counted the same way, giving 1.
        Assert.Equal({"MissingOpeningBrackets:1"}, Errors("Sales-Cost)"))
        ' An operator with nothing after it before the ')' is reported with empty error data.
        Assert.Equal({"MissingOperand:"}, Errors("(Sales+)*Cost"))
        Assert.Equal({"InvalidExpression:"}, Errors("Sales*()"))
        ' Totals match, but a ')' comes before its '('.
        Assert.Equal({"InvalidExpression:"}, Errors("Sales))-((Cost"))
        ' Equal counts are not enough here either: a single ')' before its '(' still fails as a
        ' whole expression.
        Assert.Equal({"InvalidExpression:"}, Errors("Sales)-(Cost"))
        ' An unknown name is reported with its own text as the error data.
        Assert.Equal({"InvalidOperand:Margin"}, Errors("Sales-Margin"))
        ' Each bad character is reported once for each place it appears, so two '%' give two
        ' errors.
        Assert.Equal({"InvalidCharacter:%", "InvalidCharacter:%"}, Errors("Sales%+Cost%"))
    End Sub

    <Fact>
    Public Sub CalcParsersFindTheColumnsAndGroupsACalcUses()
        Dim columnSet As New ColumnSet()
        Dim sales = columnSet.GetNewDataColumn()
        sales.Name = "Sales"
        Dim cost = columnSet.GetNewDataColumn()
        cost.Name = "Cost"
        cost.AliasName = "Sales"
        Dim tax = columnSet.GetNewDataColumn()
        tax.Name = "Tax"
        Dim columns As New List(Of ColumnBase) From {sales, cost, tax}

        Dim byName As New ColumnCalculationParser(columns, ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnName)
        ' Each used column is listed once, in the column list's order and not in the order of use.
        ' Tax is used twice and first, yet it appears once and after Sales.
        Assert.Equal({"Sales", "Tax"}, byName("Tax*2 + Sales - Tax").Select(Function(c) c.Name))
        ' An unknown name makes Parse fail.
        Assert.False(byName.Parse("Tax*Margin").Success)
        Dim byAlias As New ColumnCalculationParser(columns, ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnAlias)
        ' In alias mode, "Sales" matches Cost's alias, not the column named Sales.
        Assert.Equal({"Cost"}, byAlias("Sales/2").Select(Function(c) c.Name))
        ' The blank between ")" and "/" names no column, so Sales and Tax, which have no alias, are not used.
        Assert.Equal({"Cost"}, byAlias("(Sales - Sales) / Sales").Select(Function(c) c.Name))

        Dim north As New DataGroup With {.ID = "N1", .Name = "North"}
        Dim south As New DataGroup With {.ID = "S1", .Name = "South"}
        Dim total As New CalcGroup With {.ID = "T1", .Name = "Total"}
        ' The last group has no ID, and it must not appear in any result below.
        Dim groups As New List(Of RowGroupBase) From {north, south, total, New DataGroup With {.Name = "No ID"}}
        Dim groupParser As New CalcGroupParser(groups)
        ' Groups come back once each, in the list's order: S1 before T1, whatever their order in
        ' the text.
        Assert.Equal({"S1", "T1"}, groupParser("T1-(S1*2)").Select(Function(g) g.ID))
        ' T1 is used twice but is listed once.
        Assert.Equal({"N1", "T1"}, groupParser("(T1 - N1) / T1").Select(Function(g) g.ID))
    End Sub

    <Fact>
    Public Sub StyleInfoWritesKeyValueTextThatParsesBack()
        Dim detail As New StyleInfoDetail() With {.FontFamily = "Arial", .FontSize = "10", .FontStyle = Drawing.FontStyle.Bold,
                                                  .LeftBorder = StyleInfoDetail.Border.thin, .BackColor = Drawing.Color.FromArgb(255, 8, 0),
                                                  .TextHAlign = StyleInfoDetail.HAlign.Right}
        Dim style As New StyleInfo(detail)
        ' The font is written as semicolon-separated key:value pairs for name, size and style.
        Assert.Equal("name:Arial;size:10;fontstyle:Bold", style.Font)
        ' The back colour is written as #RRGGBB hex, so red 255, green 8, blue 0 gives #FF0800.
        Assert.Equal("#FF0800", style.BackColor)
        Assert.Equal("Right", style.HAlign)

        Dim parsed As New StyleInfoDetail(style)
        Assert.Equal("Arial", parsed.FontFamily)
        Assert.Equal("10", parsed.FontSize)
        Assert.Equal(Drawing.FontStyle.Bold, parsed.FontStyle)
        Assert.Equal(StyleInfoDetail.Border.thin, parsed.LeftBorder)
        ' Colours are compared by ToArgb, because Color equality also compares how a colour was
        ' made, not only its channels.
        Assert.Equal(Drawing.Color.FromArgb(255, 8, 0).ToArgb(), parsed.BackColor.ToArgb())
        Assert.Equal(StyleInfoDetail.HAlign.Right, parsed.TextHAlign)

        Dim noColour As New StyleInfo(New StyleInfoDetail() With {.FontFamily = "Arial"})
        ' With no back colour set, the text is empty, and parsing it back gives Color.Empty.
        Assert.Equal("", noColour.BackColor)
        Assert.True(New StyleInfoDetail(noColour).BackColor.IsEmpty)
    End Sub

    <Fact>
    Public Sub SafeIDMakerKeepsLettersAndDigitsOnly()
        ' Every character that is not a letter or digit becomes '_', and a leading digit gets a
        ' '_' in front. So "2010 Sales (NET)" has its two spaces and both brackets replaced, then
        ' gains the prefix.
        Assert.Equal("_2010_Sales__NET_", SafeIDMaker.GetSafeID("2010 Sales (NET)"))
        ' No prefix is added here, because the text starts with a letter.
        Assert.Equal("Region_1", SafeIDMaker.GetSafeID("Region-1"))
    End Sub

    <Fact>
    Public Sub ScrambleThenUnScrambleGivesTheText()
        Dim scrambler As New CAsciiScrambler("made-up test key")
        Dim scrambled = scrambler.Scramble("Ünïcode & plain text")
        ' The scrambled text must not carry the plain words through. The round trip below also has
        ' to keep the non-ASCII letters.
        Assert.DoesNotContain("plain", scrambled)
        Assert.Equal("Ünïcode & plain text", scrambler.UnScramble(scrambled))
        ' A different key does not return wrong text: it throws.
        Assert.ThrowsAny(Of Exception)(Function() New CAsciiScrambler("another key").UnScramble(scrambled))
        ' The empty string round-trips to the empty string.
        Assert.Equal("", scrambler.UnScramble(scrambler.Scramble("")))
    End Sub

    Private Shared Function Formula(ByVal calc As String, ParamArray others As Variable()) As String
        Dim target As New Variable With {.Name = "@@TARGET"}
        target.Calc = calc
        Dim variables As New List(Of Variable)(others)
        variables.Add(target)
        Return VariableEvaluator.GetVariableExcelFormula("Data", target, variables)
    End Function

    <Fact>
    Public Sub VariableFormulasTranslateIntoExcelFormulas()
        ' Each WHERE condition becomes one column and criterion pair of a SUMIFS. Text values are
        ' double-quoted and numbers are left bare.
        Assert.Equal("SUMIFS(Data!Amount ,Data!Region,""North"",Data!Year,2010)",
                     Formula("SUM($$SOURCE.Amount) WHERE $$SOURCE.Region='North' AND $$SOURCE.Year=2010"))
        ' IN expands into one SUMIFS for each listed value, and the results are added together.
        Assert.Equal("SUMIFS(Data!Amount ,Data!ACCOUNTINFO,""A"")+SUMIFS(Data!Amount ,Data!ACCOUNTINFO,""B"")",
                     Formula("SUM($$SOURCE.Amount) WHERE $$SOURCE.ACCOUNTINFO IN ('A','B')"))
        ' Keywords are matched in any case, and IN may be written with no space before its '('.
        Assert.Equal("SUMIFS(Data!Amount ,Data!Region,""N"")+SUMIFS(Data!Amount ,Data!Region,""S"")",
                     Formula("sum($$SOURCE.Amount) where $$SOURCE.Region in('N','S')"))
        Assert.Equal("INDEX(Data!Name , MATCH(""X1"",Data!Code,0))", Formula("VALUEOF($$SOURCE.Name) WHERE $$SOURCE.Code='X1'"))
        ' FIRSTVALUEOF reads row 2 of the column, the first row under the heading.
        Assert.Equal("INDEX(Data!Period, 2, 1)", Formula("FIRSTVALUEOF($$SOURCE.Period)"))
        Assert.Equal("TEXT(Data!Period,  ""MMMM YYYY"")", Formula("FORMATDATE($$SOURCE.Period, 'MMMM YYYY')"))
        Assert.Equal("CONCATENATE(""Year "",  Data!Year)", Formula("CONCAT('Year ', $$SOURCE.Year)"))

        Dim start As New Variable With {.Name = "@@START"}
        start.Calc = "FIRSTVALUEOF($$SOURCE.Period)"
        ' @@START is replaced by its own formula wherever MONTHADD uses it.
        Dim monthAdd = Formula("MONTHADD(@@START,2)", start)
        ' The carry into the year is INT((month+2-1)/12). A November start gives (11+1)/12, so one
        ' year is added; an October start gives (10+1)/12, which rounds down to none.
        Assert.StartsWith("DATE(YEAR(INDEX(Data!Period, 2, 1)) + INT((MONTH(INDEX(Data!Period, 2, 1))+2-1)/12)", monthAdd)
        ' The month part wraps with MOD 12, so November plus 2 gives 13 MOD 12, which is 1.
        Assert.Contains("MOD(MONTH(INDEX(Data!Period, 2, 1))+2, 12)", monthAdd)
    End Sub

    <Fact>
    Public Sub RangeBatcherPacksRangesIntoShortBatches()
        Dim batcher As New ExcelSafeRangeBatcher()
        ' Forty ranges of 8 or 9 characters, joined by commas, come to about 360 characters, well
        ' over one batch's limit.
        Dim ranges = Enumerable.Range(1, 40).Select(Function(i) "A" & i & ":K" & (i + 1000)).ToArray()
        batcher.AddRange(String.Join(",", ranges.Take(30)))
        batcher.AddRange(String.Join(",", ranges.Skip(30)))
        Assert.True(batcher.RangeBatchesList.Count > 1)
        ' Every batch is between 1 and 220 characters long.
        Assert.All(batcher.RangeBatchesList, Sub(b) Assert.InRange(b.Length, 1, 220))
        ' Splitting every batch on commas gives back all forty ranges in order. So no range is cut
        ' or reordered, including across the two AddRange calls.
        Assert.Equal(ranges, batcher.RangeBatchesList.SelectMany(Function(b) b.Split(","c)))
    End Sub

End Class
