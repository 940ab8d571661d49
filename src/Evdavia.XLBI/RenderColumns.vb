' Lays out the ordered output columns of a worksheet report from a report definition and a column
' set, and generates the worksheet formula each column carries. The constructor calls
' InitialiseRenderColumns once. It adds hidden helper columns first (identifier, sign control, and
' optionally what-if parameters), then the left columns, then the measure columns. The measure
' columns are repeated once per distinct value of a horizontal group-by column when one is set.
' Measure columns get their formulas from GetRawNumberCalc, which sums or looks up against the
' source sheet, while calc columns get theirs from GetCalc, which rewrites the calc expression and
' recurses into nested calcs. The public properties and lookups only read what initialisation left
' behind, and initialisation also replaces the report definition's MeasureColumns array.
Imports System.Text.RegularExpressions

Imports Evdavia.NET.ReportingTrees

Public Class RenderColumns


    ''' <summary>
    ''' Named range given to the hidden first column, which is bound to the first identifier column
    ''' of the column set.
    ''' </summary>
    Public Const GENIEIDHIDDENCOL_NAMEDRANGE As String = "XLGENIE_HIDDENID"
    Private Const COLUMNSWITCHBOARD_NAMED_RANGE As String = "XLGENIE_SWITCH"
    Public Const WHATIF_PARAMS_NAMED_RANGE As String = "XLG_WIF_PRM"
    ''' <summary>
    ''' Picks the current column's multiplier out of the parameter string built at the end of
    ''' InitialiseRenderColumns. Each entry is four characters followed by "|", so entry k starts at
    ''' (k-1)*5+1, written here as (k-1)*4+k; for XLG_WI_COL = 3 that gives MID(XLG_WIF_PRM,11,4),
    ''' the third "1.00" in "1.00|1.00|1.00|".
    ''' </summary>
    Private WHATIF_MULTIPLIER_FORMULA As String = String.Format("MID({0},({1}-1)*4+{1},4)", WHATIF_PARAMS_NAMED_RANGE, "XLG_WI_COL")
    ''' <summary>
    ''' Named range of the hidden sign control column; the generated formulas multiply by XLG_SC, so
    ''' its value (initially "1") scales or flips every such figure.
    ''' </summary>
    Public Const SIGNCONTROL_NAMED_RANGE As String = "XLG_SC"

    ''' <summary>
    ''' Every column in worksheet order, hidden and zero-width ones included; because numbering
    ''' starts at 1 and rises by one per Add, each ColumnNumber equals the column's 1-based position
    ''' in this list.
    ''' </summary>
    Private mlstRenderColumns As New List(Of RenderColumn)
    ''' <summary>
    ''' Left-side columns only; each entry is also held in mlstRenderColumns.
    ''' </summary>
    Private mlstLeftRenderColumns As New List(Of RenderColumn)
    Private mobjReportDef As ReportDefinition
    Private mobjColumnSet As ColumnSet
    ''' <summary>
    ''' Late-bound source worksheet; its Name, Names, UsedRange and Application.Version are read
    ''' while building formulas.
    ''' </summary>
    Private mobjSheetSource As Object

    ''' <summary>
    ''' Special columns remembered during initialisation. The measure ones stay Nothing when no
    ''' measure column is rendered, and the what-if one stays Nothing unless what-ifs are supported.
    ''' </summary>
    Private mobjIdentifierColumn As RenderColumn
    Private mobjSignControlCol As RenderColumn
    Private mobjWhatIFMultiplierCol As RenderColumn
    Private mobjFirstMeasureCol As RenderColumn
    Private mobjFirstVisibleMeasureCol As RenderColumn
    Private mobjLastMeasureCol As RenderColumn

    Private mblnSupportWhatIFs As Boolean
    Private mblnSupportColumnSwitchBoard As Boolean

    ''' <summary>
    ''' All layout and formula generation happens inside this call; afterwards the passed report
    ''' definition's MeasureColumns also contains the hidden data columns added for percentage
    ''' calcs.
    ''' </summary>
    Public Sub New(ByVal sourceSheet As Object, ByVal reportDefinition As ReportDefinition, _
                   ByVal columnSet As ColumnSet, ByVal supportWhatIFs As Boolean, _
                   ByVal supportColumnSwitchboard As Boolean)
        mobjSheetSource = sourceSheet
        mobjReportDef = reportDefinition
        mobjColumnSet = columnSet
        mblnSupportWhatIFs = supportWhatIFs
        mblnSupportColumnSwitchBoard = supportColumnSwitchboard
        InitialiseRenderColumns()
    End Sub

    Public ReadOnly Property ColumnList() As List(Of RenderColumn)
        Get
            Return mlstRenderColumns
        End Get
    End Property


    ''' <summary>
    ''' Returns the first column that is neither hidden nor zero-width (width -1 counts as visible),
    ''' falling back to the hidden identifier column at position 0. GetRawNumberCalc calls this
    ''' while the list is still being built, so at that time it only sees the columns added so far.
    ''' </summary>
    Public ReadOnly Property FirstVisibleColumn() As RenderColumn
        Get
            Dim objRenderCol As RenderColumn = ColumnList(0)
            For Each objCol In ColumnList
                If objCol.Hidden = False And objCol.Width <> 0 Then objRenderCol = objCol : Exit For
            Next
            Return objRenderCol
        End Get
    End Property

    ''' <summary>
    ''' Matches on the native column name of the first vertical group-by column; returns Nothing
    ''' when there is no vertical grouping or when no render column has that native column.
    ''' </summary>
    Public ReadOnly Property FirstGroupByColumn() As RenderColumn
        Get
            Dim objRenderCol As RenderColumn = Nothing
            If mobjReportDef.VerticalGroupByColumns.Length > 0 Then
                For Each objCol In ColumnList
                    If (Not (objCol.NativeColumnSetColumn Is Nothing) _
                       AndAlso objCol.NativeColumnSetColumn.Name = mobjReportDef.VerticalGroupByColumns(0).Name) Then
                        objRenderCol = objCol : Exit For
                    End If
                Next
            End If
            Return objRenderCol
        End Get
    End Property

    ''' <summary>
    ''' The level is 1-based, so level 1 reads VerticalGroupByColumns(0). Levels above the count
    ''' throw here, while a level of 0 or below passes the check and reaches the array with a
    ''' negative index.
    ''' </summary>
    Public ReadOnly Property GroupByColumnForLevel(ByVal level As Long) As RenderColumn
        Get
            Dim objRenderCol As RenderColumn = Nothing
            If level > mobjReportDef.VerticalGroupByColumns.Length Then
                Throw New Exception("There is not that many grouping levels : " & level)
            End If
            If mobjReportDef.VerticalGroupByColumns.Length > 0 Then
                For Each objCol In ColumnList
                    If (Not (objCol.NativeColumnSetColumn Is Nothing) _
                       AndAlso objCol.NativeColumnSetColumn.Name = mobjReportDef.VerticalGroupByColumns(level - 1).Name) Then
                        objRenderCol = objCol : Exit For
                    End If
                Next
            End If
            Return objRenderCol
        End Get

    End Property

    Public ReadOnly Property SignControlColumn() As RenderColumn
        Get
            Return mobjSignControlCol
        End Get
    End Property

    Public ReadOnly Property FirstMeasureColumn() As RenderColumn
        Get
            Return mobjFirstMeasureCol
        End Get
    End Property

    Public ReadOnly Property FirstVisibleMeasureColumn() As RenderColumn
        Get
            Return mobjFirstVisibleMeasureCol
        End Get
    End Property

    Public ReadOnly Property LastMeasureColumn() As RenderColumn
        Get
            Return mobjLastMeasureCol
        End Get
    End Property

    Public ReadOnly Property IdentifierColumn() As RenderColumn
        Get
            Return mobjIdentifierColumn
        End Get
    End Property

    Public ReadOnly Property LeftRenderColumns() As List(Of RenderColumn)
        Get
            Return mlstLeftRenderColumns
        End Get
    End Property

    ''' <summary>
    ''' Collects the distinct values in the first column of a named range, skipping the given number
    ''' of leading rows and any hidden row, in order of first appearance. The last row comes from
    ''' GetUsedRangeRowEnd on column 1; for example, ignoring 1 row with a last row of 10 reads rows
    ''' 2 to 10.
    ''' </summary>
    Private Function _GetDistinctRangeColumn1Values(ByRef theBook As Object, ByVal sheetName As String, _
                                                    ByVal rangeName As String, _
                                                    ByVal startingRowsToIgnore As Long) As List(Of String)
        Dim objRange As Object
        Dim objSheet As Object
        Dim lngRow As Long
        Dim lngLastRow As Long
        Dim strCurrentVal As String = ""

        _GetDistinctRangeColumn1Values = New List(Of String)

        objSheet = theBook.Worksheets(sheetName)
        objRange = objSheet.Range(rangeName)

        lngLastRow = modExcelUtilities.GetUsedRangeRowEnd(theBook, sheetName, 1, False)

        For lngRow = startingRowsToIgnore + 1 To lngLastRow
            If objRange.Cells(lngRow, 1).Rows.Hidden = False Then
                If _GetDistinctRangeColumn1Values.IndexOf(objRange.Cells(lngRow, 1).Value) < 0 Then
                    _GetDistinctRangeColumn1Values.Add(objRange.Cells(lngRow, 1).Value)
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Finds data columns that calc measures with a percentage format depend on but that are not
    ''' measures themselves, so InitialiseRenderColumns can render them as hidden measures that the
    ''' calc formulas can reference by named range. The data and calc columns feed the parser, the
    ''' data columns of each matching calc are gathered, duplicates are dropped by name, and any
    ''' already present as a measure are removed.
    ''' </summary>
    Private Function GetDataColsWhichAreNotInReportRequiredForCalcs() As List(Of StaticColumn)
        Dim lstDataCols As New List(Of StaticColumn)
        Dim lstAllColumnsIncludingCalcs As New List(Of ColumnBase)
        Dim lstDataColsWhichAreNotInReportRequiredForCalcs As New List(Of StaticColumn)

        For Each objDataColumn As StaticColumn In mobjColumnSet.DataColumns
            lstAllColumnsIncludingCalcs.Add(objDataColumn)
        Next
        For Each objCalcColumn As CalcColumn In mobjColumnSet.CalcColumns
            lstAllColumnsIncludingCalcs.Add(objCalcColumn)
        Next

        Dim objColumnCalculationParser As New ColumnCalculationParser(lstAllColumnsIncludingCalcs, ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnName)
        Dim objNativeColumn As ColumnBase
        For Each objReportColumn As ReportColumn In mobjReportDef.MeasureColumns
            objNativeColumn = GetNativeColumnSetColumn(objReportColumn.Name)
            ' A format counts as a percentage when it contains "%", either on the report column or
            ' as the calc's default format; Or evaluates both sides.
            If TypeOf objNativeColumn Is CalcColumn AndAlso (objReportColumn.CustomNumberFormat Like "*%*" Or CType(objNativeColumn, CalcColumn).CustomDefaultNumberFormat Like "*%*") Then
                lstDataCols.AddRange(objColumnCalculationParser.GetAllDataColumnsForCalc(CType(objNativeColumn, CalcColumn).Calculation))
            End If
        Next

        'NOW WE NEED TO MAKE SURE THAT THE HAVE ONLY DISTRICT COLUMNS IN THEIR LIST
        For Each objPotentialDataCol As StaticColumn In lstDataCols
            ' Keeps the first occurrence per name, so a data column used by two percentage calcs
            ' is added only once.
            Dim blnAlreadyExists As Boolean = False
            For Each objExistingDataCol As StaticColumn In lstDataColsWhichAreNotInReportRequiredForCalcs
                If objExistingDataCol.Name = objPotentialDataCol.Name Then
                    blnAlreadyExists = True
                    Exit For
                End If
            Next
            If blnAlreadyExists = False Then
                lstDataColsWhichAreNotInReportRequiredForCalcs.Add(objPotentialDataCol)
            End If
        Next

        'Now we need to remove the data cols which now exist in the report
        For Each objReportColumn As ReportColumn In mobjReportDef.MeasureColumns
            ' Removing inside the For Each is followed immediately by Exit For, so the modified
            ' list is never enumerated further; names are unique here after the step above.
            For Each objExistingDataCol As StaticColumn In lstDataColsWhichAreNotInReportRequiredForCalcs
                If objReportColumn.Name = objExistingDataCol.Name Then
                    lstDataColsWhichAreNotInReportRequiredForCalcs.Remove(objExistingDataCol)
                    Exit For
                End If
            Next
        Next

        GetDataColsWhichAreNotInReportRequiredForCalcs = lstDataColsWhichAreNotInReportRequiredForCalcs
    End Function

    ''' <summary>
    ''' Builds the whole column list in order: identifier column 1, sign control column 2, an
    ''' optional what-if column, then pass 1 (left columns) and pass 2 (measure columns), numbering
    ''' each added column consecutively. It also sets the remembered special columns and finally
    ''' fills in the what-if parameter string, which needs the first and last measure column
    ''' numbers.
    ''' </summary>
    Private Sub InitialiseRenderColumns()
        Dim objRenderColumn As RenderColumn = Nothing
        Dim lngColumnNumber As Long = 1
        Dim arrReportDefColumns() As ReportColumn
        Dim lstRowHeaders As New List(Of String)
        Dim strGroupSuffix As String = ""
        Dim blnHasBeenAtFirstMeasureColumn As Boolean = False
        ' With a horizontal group-by, the distinct visible values of that named range, from its
        ' second row to the used-range row count, become headers, and every measure column is
        ' rendered once per header. For example, headers "East" and "West" with 3 measures give 6
        ' measure render columns.
        If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
            Dim objColRefRange As Object
            Dim lngUsedRangeLastRow As Long = mobjSheetSource.UsedRange.Rows.Count
            Dim lngCurrentRefRangeRow As Long
            objColRefRange = mobjSheetSource.Names(mobjReportDef.HorizontalGroupByColumn.Name).RefersToRange
            For lngCurrentRefRangeRow = 2 To lngUsedRangeLastRow
                If objColRefRange.Cells(lngCurrentRefRangeRow, 1).Rows.Hidden = False Then
                    If lstRowHeaders.IndexOf(objColRefRange.Cells(lngCurrentRefRangeRow, 1).Value) < 0 Then
                        lstRowHeaders.Add(objColRefRange.Cells(lngCurrentRefRangeRow, 1).Value)
                    End If
                End If
            Next
        End If

        mlstRenderColumns = New List(Of RenderColumn)

        'Create a hidden Genie ID column
        mlstRenderColumns.Add(New RenderColumn() With {
                                   .NativeColumnSetColumn = mobjColumnSet.IdentifierColumns(0),
                                   .NamedRangeName = GENIEIDHIDDENCOL_NAMEDRANGE,
                                   .Hidden = True,
                                   .ColType = RenderColumn.Type.RawText,
                                   .ColumnNumber = lngColumnNumber
                               })

        lngColumnNumber += 1

        ' Sign control column: hidden, static value "1", named XLG_SC; the raw-number and inline
        ' SUMIFS formulas are multiplied by it.
        mobjSignControlCol = New RenderColumn
        mobjSignControlCol.Hidden = True
        mobjSignControlCol.ColType = RenderColumn.Type.StaticValue
        mobjSignControlCol.Value = "1"
        mobjSignControlCol.ColumnNumber = lngColumnNumber
        mobjSignControlCol.NamedRangeName = SIGNCONTROL_NAMED_RANGE
        mlstRenderColumns.Add(mobjSignControlCol)
        lngColumnNumber += 1


        'Create a "pseudo" column if we are using generating a WI report
        If mblnSupportWhatIFs Then
            ' The what-if column is created now to reserve its column number, but its value stays
            ' empty until all measure columns exist.
            mobjWhatIFMultiplierCol = New RenderColumn
            mobjWhatIFMultiplierCol.Hidden = True
            mobjWhatIFMultiplierCol.ColType = RenderColumn.Type.StaticValue
            mobjWhatIFMultiplierCol.Value = ""
            mobjWhatIFMultiplierCol.ColumnNumber = lngColumnNumber
            mobjWhatIFMultiplierCol.NamedRangeName = WHATIF_PARAMS_NAMED_RANGE
            mlstRenderColumns.Add(mobjWhatIFMultiplierCol)
            lngColumnNumber += 1
        End If

        'Now we go through the left columns adding them FIRST
        Dim intI As Int16
        ' Pass 1 prepares the left columns and pass 2 the measure columns; both then go through
        ' the same rendering loop below.
        For intI = 1 To 2
            Dim blnIsGroupByRow As Boolean = False
            Dim lngGroupByRowCount As Long = 1
            Dim blnColFound As Boolean = False

            If intI = 1 Then
                Dim lstLeftColumns As List(Of ReportColumn) = New List(Of ReportColumn)
                arrReportDefColumns = mobjReportDef.LeftColumns
                For Each objReportDefColumn In arrReportDefColumns
                    lstLeftColumns.Add(objReportDefColumn)
                Next
                'We need to ensure that ANY Genie IDs have been added to the left columns
                For Each objGenieIDCol As StaticColumn In mobjColumnSet.IdentifierColumns
                    blnColFound = False
                    For Each objReportDefColumn In lstLeftColumns
                        If objReportDefColumn.Name = objGenieIDCol.Name Then
                            blnColFound = True
                            Exit For
                        End If
                    Next
                    If Not blnColFound Then
                        ' Missing identifier columns are inserted at the front with width "0", so
                        ' each later insertion lands before earlier ones. The final order is
                        ' modify-cell columns, then group-by columns, then identifier columns
                        ' (each group in reverse), then the defined left columns.
                        lstLeftColumns.Insert(0, New ReportColumn() With {
                            .Name = objGenieIDCol.Name,
                            .Type = ReportColumn.ReportColumnType.normal,
                            .Width = "0"
                        })
                    End If
                Next
                'We need to make sure that the group by column(s) are included Left Columns
                For Each objGroupByColumn As ReportColumn In mobjReportDef.VerticalGroupByColumns
                    blnColFound = False
                    For Each objReportDefColumn In lstLeftColumns
                        ' Identifier and group-by names match case-sensitively, whereas the
                        ' modify-cell WHERE columns below match ignoring case.
                        If objReportDefColumn.Name = objGroupByColumn.Name Then
                            blnColFound = True
                            Exit For
                        End If
                    Next
                    If Not blnColFound Then
                        lstLeftColumns.Insert(0, New ReportColumn() With {
                            .Name = objGroupByColumn.Name,
                            .Type = ReportColumn.ReportColumnType.normal,
                            .Width = "0"
                        })
                    End If
                Next
                If Not mobjColumnSet.ModifyCells Is Nothing Then
                    For Each objModifyCell In mobjColumnSet.ModifyCells
                        blnColFound = False
                        For Each objReportDefColumn In lstLeftColumns
                            If objReportDefColumn.Name.ToUpper() = objModifyCell.WHEREColumnName.ToUpper() Then
                                blnColFound = True
                                Exit For
                            End If
                        Next
                        If Not blnColFound Then
                            lstLeftColumns.Insert(0, New ReportColumn() With {
                                .Name = objModifyCell.WHEREColumnName,
                                .Type = ReportColumn.ReportColumnType.normal,
                                .Width = "0"
                            })
                        End If
                    Next
                End If
                arrReportDefColumns = lstLeftColumns.ToArray
            Else
                ' Hidden data columns needed by percentage calcs go before the report's own
                ' measures. MeasureColumns is then overwritten with the combined array, so the
                ' Subtotalled check, GetCalc's measure test and SubtotalledColumns all treat them
                ' as measures.
                Dim lstMeasureColumns As List(Of ReportColumn) = New List(Of ReportColumn)
                'We get the data columns NOT already in the report required for calculation
                For Each objDataColumn As StaticColumn In GetDataColsWhichAreNotInReportRequiredForCalcs()
                    Dim objNewReportColumn As New ReportColumn
                    objNewReportColumn.Name = objDataColumn.Name
                    objNewReportColumn.Width = "0"
                    objNewReportColumn.Type = ReportColumn.ReportColumnType.normal
                    lstMeasureColumns.Add(objNewReportColumn)
                Next
                For Each objMeasureColumn As ReportColumn In mobjReportDef.MeasureColumns
                    lstMeasureColumns.Add(objMeasureColumn)
                Next
                mobjReportDef.MeasureColumns = lstMeasureColumns.ToArray
                arrReportDefColumns = mobjReportDef.MeasureColumns
                ' The header count sets how many times the measure set repeats; with no visible
                ' headers the loop below runs zero times and no measure column is rendered.
                If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
                    blnIsGroupByRow = True
                    lngGroupByRowCount = lstRowHeaders.Count
                End If
            End If

            ' Pass 1 always runs this once; in pass 2 with grouping, lngCurrGrpRow picks the
            ' header whose copy of the measures is being built.
            For lngCurrGrpRow As Long = 1 To lngGroupByRowCount

                For Each objReportColumn As ReportColumn In arrReportDefColumns

                    objRenderColumn = New RenderColumn

                    ' The first and last measure columns are tracked across every group copy; the
                    ' first visible one is the first whose report width is not the string "0".
                    If intI = 2 Then
                        If Not blnHasBeenAtFirstMeasureColumn Then
                            mobjFirstMeasureCol = objRenderColumn
                            blnHasBeenAtFirstMeasureColumn = True
                        End If
                        If mobjFirstVisibleMeasureCol Is Nothing And objReportColumn.Width <> "0" Then
                            mobjFirstVisibleMeasureCol = objRenderColumn
                        End If
                        mobjLastMeasureCol = objRenderColumn
                    End If
                    ' With grouping, the second header gives suffix "_2", so measure "Sales" gets
                    ' named range "Sales_2" and its GroupData is that header value; otherwise the
                    ' suffix is empty.
                    If blnIsGroupByRow Then
                        strGroupSuffix = "_" & lngCurrGrpRow
                        objRenderColumn.GroupData = lstRowHeaders(lngCurrGrpRow - 1)
                    Else
                        strGroupSuffix = ""
                    End If

                    ' A width of -1 means default width; only the exact string "0" makes the
                    ' column zero-width.
                    objRenderColumn.Width = -1

                    If objReportColumn.Width = "0" Then
                        objRenderColumn.Width = 0
                    End If

                    objRenderColumn.CustomNumberFormat = objReportColumn.CustomNumberFormat

                    objRenderColumn.GroupSuffix = strGroupSuffix

                    objRenderColumn.NamedRangeName = objReportColumn.Name & objRenderColumn.GroupSuffix

                    ' The native column may be Nothing when the name is in neither the data nor
                    ' the calc columns of the set.
                    objRenderColumn.NativeColumnSetColumn = GetNativeColumnSetColumn(objReportColumn.Name)

                    ' Inserted left columns are also of type normal, so this path covers them.
                    ' Calcs become Calc on both sides, other left columns become RawTextXREF, and
                    ' other measure columns become RawNumber. A measure column missing from the
                    ' column set throws; a missing left column does not.
                    If objReportColumn.Type = ReportColumn.ReportColumnType.normal Then
                        ' Calcs should be calculated in the left columns even on dual sheet models

                        If TypeOf objRenderColumn.NativeColumnSetColumn Is CalcColumn Then
                            ' A calc with no report-level format inherits the calc's default
                            ' number format.
                            If String.IsNullOrEmpty(objRenderColumn.CustomNumberFormat) Then
                                objRenderColumn.CustomNumberFormat = CType(objRenderColumn.NativeColumnSetColumn, CalcColumn).CustomDefaultNumberFormat
                            End If
                            objRenderColumn.ColType = RenderColumn.Type.Calc

                            ' Any <SUFFIX> placeholder in the generated formula becomes the group
                            ' suffix, or is removed when there is no horizontal grouping.
                            objRenderColumn.ValueCalc = Replace(GetCalc(objRenderColumn), "<SUFFIX>", objRenderColumn.GroupSuffix)
                            ' Wrap calc with IFERROR to handle divide by zero error
                            If (CType(objRenderColumn.NativeColumnSetColumn, CalcColumn).HandleDivByZero = True) Then
                                ' At version 12 or above the calc is wrapped in IFERROR(calc, 0);
                                ' otherwise IF(ISERROR(calc),0,calc) is used, which repeats the
                                ' whole expression.
                                If (mobjSheetSource.Application.Version >= 12) Then
                                    objRenderColumn.ValueCalc = "IFERROR(" & objRenderColumn.ValueCalc & ", 0)"
                                Else
                                    objRenderColumn.ValueCalc = "IF(ISERROR(" & objRenderColumn.ValueCalc & "),0," & objRenderColumn.ValueCalc & ")"
                                End If
                            End If
                        ElseIf intI = 1 Then
                            objRenderColumn.ColType = RenderColumn.Type.RawTextXREF
                        Else
                            objRenderColumn.ColType = RenderColumn.Type.RawNumber

                            If objRenderColumn.NativeColumnSetColumn Is Nothing Then
                                Throw New Exception(objRenderColumn.NamedRangeName & " is specified in the " & _
                                                   "report but does not exist. Maybe the column set has changed??")
                            End If
                            ' Measure columns that are not calcs take their formula from
                            ' GetRawNumberCalc, which begins with "=".
                            objRenderColumn.ValueCalc = GetRawNumberCalc(objRenderColumn)
                        End If
                    ElseIf objReportColumn.Type = ReportColumn.ReportColumnType.Spacer Then
                        objRenderColumn.ColType = RenderColumn.Type.Spacer
                    Else
                        Throw New Exception(objReportColumn.Type.ToString & " not implemented for rendering")
                    End If


                    ' A column is subtotalled when a same-named non-spacer measure exists, which
                    ' includes the inserted hidden data columns and any left column sharing a
                    ' measure's name.
                    For Each objMVCol As ReportColumn In mobjReportDef.MeasureColumns
                        If objMVCol.Name = objReportColumn.Name And objMVCol.Type <> ReportColumn.ReportColumnType.Spacer Then
                            objRenderColumn.Subtotalled = True
                            Exit For
                        End If
                    Next
                    objRenderColumn.ColumnNumber = lngColumnNumber
                    ' The left column bound to the first identifier column becomes RawText instead
                    ' of RawTextXREF and is remembered as IdentifierColumn; if several match, the
                    ' last one is kept.
                    If intI = 1 Then
                        If Not objRenderColumn.NativeColumnSetColumn Is Nothing Then
                            If objRenderColumn.NativeColumnSetColumn.Name = mobjColumnSet.IdentifierColumns(0).Name Then
                                mobjIdentifierColumn = objRenderColumn
                                objRenderColumn.ColType = RenderColumn.Type.RawText
                            End If
                        End If
                        mlstLeftRenderColumns.Add(objRenderColumn)
                    End If
                    mlstRenderColumns.Add(objRenderColumn)
                    lngColumnNumber += 1
                Next
            Next
        Next

        ' One "1.00" entry per column number from the first to the last measure column, separated
        ' and terminated by "|". For measures in columns 6 to 8 this gives "1.00|1.00|1.00|", the
        ' layout WHATIF_MULTIPLIER_FORMULA slices.
        If mblnSupportWhatIFs Then
            Dim strWIParams As String = ""
            For lngColIndex As Long = FirstMeasureColumn.ColumnNumber To LastMeasureColumn.ColumnNumber

                If strWIParams <> "" Then strWIParams += "|"
                strWIParams += "1.00"
            Next
            strWIParams += "|"
            mobjWhatIFMultiplierCol.Value = strWIParams
        End If

    End Sub

    ''' <summary>
    ''' Turns a calc column's expression into a worksheet formula for one render column. The text
    ''' goes through StringTokenizer with double-quote delimiters, and operators and parentheses are
    ''' surrounded by "|" so each operand appears as |name|. Data columns that are measures become
    ''' their suffixed named range, and other data columns are replaced by an inline sum or lookup.
    ''' Calc columns that are measures become their suffixed named range, and others are expanded
    ''' inline and processed by a recursive call that passes the expanded text as recursiveCalc.
    ''' </summary>
    Private Function GetCalc(ByVal renderColumn As RenderColumn, Optional ByVal recursiveCalc As String = Nothing) As String
        Dim blnIsAReportColumn As Boolean
        Dim objTmpCalcColumn As CalcColumn
        Dim objTmpStaticColumn As StaticColumn
        Dim objTmpReportColumn As ReportColumn
        Dim objCT As StringTokenizer
        Dim strFinalCalc As String
        Dim strOriginalCalc As String 'XLG_SC * (SUM(GRANTS!ACTUAL + GRANTS!PROVISIONS))
        Dim strRETURNCalc As String     'XLG_SC * (GRANTS!ACTUAL + GRANTS!PROVISIONS)
        Const SUFFIX_TOKEN As String = "<SUFFIX>"

        If String.IsNullOrEmpty(recursiveCalc) Then
            strOriginalCalc = CType(renderColumn.NativeColumnSetColumn, CalcColumn).Calculation
            strRETURNCalc = strOriginalCalc
        Else
            strOriginalCalc = recursiveCalc
            strRETURNCalc = recursiveCalc
        End If

        ' CHOOSESWITCHBOARDLAST(pattern): with the wrapper and every ")" removed and the result
        ' trimmed, the pattern is matched with Like against uppercased data column names. The
        ' matches are sorted and nested from last to first, so the last sorted name becomes the
        ' outermost IF.
        If strOriginalCalc.ToUpper() Like "CHOOSESWITCHBOARDLAST(*" Then
            Dim lstSwitchboards As List(Of String) = New List(Of String)
            Dim intSwitch As Int16
            Dim strToken As String
            Dim strSwitchboard As String

            strOriginalCalc = strOriginalCalc.ToUpper().Replace("CHOOSESWITCHBOARDLAST(", "")
            strOriginalCalc = strOriginalCalc.Replace(")", "")
            strOriginalCalc = strOriginalCalc.Trim()

            'Now make a list of all the swtichboards in the calc
            For Each objDataColumn As StaticColumn In mobjColumnSet.DataColumns
                If objDataColumn.Name.ToUpper() Like strOriginalCalc Then
                    lstSwitchboards.Add(objDataColumn.Name)
                End If
            Next

            lstSwitchboards.Sort()

            'we will now layer these IFERRORs
            strRETURNCalc = ""
            For intSwitch = lstSwitchboards.Count - 1 To 0 Step -1
                strSwitchboard = lstSwitchboards(intSwitch)
                ' For matches A1 and A2, A2 builds IF(...~(A2)~..., {0},|A2|) first, and A1's
                ' token is then formatted into its {0} slot; the innermost {0} left over becomes
                ' 0. The ~( and )~ markers stand in for braces until all formatting is done, so
                ' String.Format never sees braces of its own.
                strToken = "IF(ISERROR(FIND(""~(" & strSwitchboard & ")~"", VLOOKUP(SWITCHBOARDCONTROLLER,SWITCHBOARDCONTROLLERDATA,2,0))), {0},|" & strSwitchboard & "|)"
                If strRETURNCalc = "" Then
                    strRETURNCalc = strToken
                Else
                    strRETURNCalc = String.Format(strRETURNCalc, strToken)
                End If
            Next
            strRETURNCalc = strRETURNCalc.Replace("~(", "{")
            strRETURNCalc = strRETURNCalc.Replace(")~", "}")
            strRETURNCalc = strRETURNCalc.Replace("{0}", "0")
            objCT = New StringTokenizer(strRETURNCalc, """", """""")
            strRETURNCalc = objCT.ExpressionTokenized
        Else

            objCT = New StringTokenizer(strRETURNCalc, """", """""")
            strRETURNCalc = objCT.ExpressionTokenized

            ' For example, "A+B*(C)" becomes "|A|+|B|*||(|C|)||", so every operand is bounded by
            ' "|" and can be found as |name|.
            strRETURNCalc = Replace(strRETURNCalc, "(", "|(|")
            strRETURNCalc = Replace(strRETURNCalc, ")", "|)|")
            strRETURNCalc = Replace(strRETURNCalc, "*", "|*|")
            strRETURNCalc = Replace(strRETURNCalc, "/", "|/|")
            strRETURNCalc = Replace(strRETURNCalc, "+", "|+|")
            strRETURNCalc = Replace(strRETURNCalc, "-", "|-|")
            strRETURNCalc = "|" & strRETURNCalc
            strRETURNCalc = strRETURNCalc & "|"

        End If

        'First we iterate through each data col and any calc tokens with |<colname>| in them
        ' are replaced by the proper named range (based on renderColumn.GroupSuffix)
        For Each objTmpStaticColumn In mobjColumnSet.DataColumns
            ' The match only looks at whole operands bounded by "|", not at substrings of longer
            ' names.
            If InStr(strRETURNCalc, "|" & objTmpStaticColumn.Name & "|") > 0 Then
                blnIsAReportColumn = False
                ' But we need to ensure that if the column IS a measure column then
                ' we leave the pre/post r suffix as is.. ie we don't increment from
                ' 4r onwards
                For Each objTmpReportColumn In mobjReportDef.MeasureColumns
                    If objTmpReportColumn.Name = objTmpStaticColumn.Name Then
                        blnIsAReportColumn = True : Exit For
                    End If
                Next
                If Not blnIsAReportColumn Then      'Not Measure column
                    Dim sRawNumCalc As String

                    'First, replace Data Sheet names
                    strRETURNCalc = Replace(strRETURNCalc, mobjSheetSource.Name & "!" & objTmpStaticColumn.Name, "<GETCALCTOKEN>")
                    strRETURNCalc = Replace(strRETURNCalc, ", |" & objTmpStaticColumn.Name & "|, ", "<GETCALCTOKEN2>")
                    strRETURNCalc = Replace(strRETURNCalc, ", " & objTmpStaticColumn.Name & ", ", "<GETCALCTOKEN2>")
                    strRETURNCalc = Replace(strRETURNCalc, ", |" & objTmpStaticColumn.Name & "|)", "<GETCALCTOKEN3>")
                    strRETURNCalc = Replace(strRETURNCalc, ", " & objTmpStaticColumn.Name & ")", "<GETCALCTOKEN3>")

                    ' Below version 13000 the formula comes from GetRawNumberCalc for a temporary
                    ' RawNumber column with the leading "=" stripped and the result parenthesised.
                    ' Otherwise an inline SUMIFS is built; for sheet Data, column Amount and
                    ' identifier Code it reads "(XLG_SC * SUMIFS(Data!Amount, Data!Code, Code))".
                    If mobjSheetSource.Application.Version < 13000 Then
                        Dim roRawNumCol As New RenderColumn
                        roRawNumCol.ColType = RenderColumn.Type.RawNumber
                        roRawNumCol.GroupSuffix = renderColumn.GroupSuffix
                        roRawNumCol.GroupData = renderColumn.GroupData
                        roRawNumCol.NativeColumnSetColumn = objTmpStaticColumn
                        If roRawNumCol.NativeColumnSetColumn Is Nothing Then
                            Throw New Exception(roRawNumCol.NamedRangeName & " is specified in the calculation " _
                               & strRETURNCalc & "  but does not exist. Maybe the column set has changed??")
                        End If
                        sRawNumCalc = GetRawNumberCalc(roRawNumCol)
                        If Left(sRawNumCalc, 1) = "=" Then
                            sRawNumCalc = Mid(sRawNumCalc, 2)
                        End If
                        sRawNumCalc = "(" & sRawNumCalc & ")"
                    Else
                        ' With no identifier columns in the set, the report definition's
                        ' IdentifierColumn supplies the single criterion pair instead.
                        If mobjColumnSet.IdentifierColumns.Length > 0 Then
                            sRawNumCalc = "(XLG_SC * SUMIFS(" & mobjSheetSource.Name & "!" & objTmpStaticColumn.Name
                            For Each objIDColumn As StaticColumn In mobjColumnSet.IdentifierColumns
                                sRawNumCalc &= ", " & mobjSheetSource.Name & "!" & objIDColumn.Name & ", " _
                                            & objIDColumn.Name
                            Next
                        Else
                            sRawNumCalc = "(XLG_SC * SUMIFS(" & mobjSheetSource.Name & "!" & objTmpStaticColumn.Name _
                                & ", " & mobjSheetSource.Name & "!" & mobjReportDef.IdentifierColumn.Name & ", " & mobjReportDef.IdentifierColumn.Name
                        End If
                        ' SumIfs: add horizontal breakdown if applicable
                        If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
                            ' The group header value is added as a quoted literal criterion, so
                            ' each group copy sums only its own rows.
                            sRawNumCalc &= ", " & mobjSheetSource.Name & "!" & mobjReportDef.HorizontalGroupByColumn.Name _
                                    & ", " & """" & renderColumn.GroupData & """"
                        End If
                        ' SumIfs: add page field breakdown if applicable
                        If Not mobjReportDef.PageField Is Nothing Then
                            ' When XLGENIE_PageField is "(All)", the criterion is the page field
                            ' column itself; otherwise it is the selected page field value.
                            sRawNumCalc &= ", " & mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name _
                                    & ", " & "IF(" & "XLGENIE_PageField" & " = ""(All)""," & mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name & ", " & "XLGENIE_PageField" & ")"
                        End If
                        sRawNumCalc &= "))"
                    End If
                    ' The operand is marked, the expression is untokenized, and only then is the
                    ' inline formula inserted and the whole text retokenized. This way the quoted
                    ' literals inside sRawNumCalc go through the tokenizer along with the rest of
                    ' the expression.
                    strRETURNCalc = Replace(strRETURNCalc, "|" & objTmpStaticColumn.Name & "|", "<REPLACETHISCALCCOLUMNHERE>")

                    strRETURNCalc = objCT.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(strRETURNCalc)

                    strRETURNCalc = Replace(strRETURNCalc, "<REPLACETHISCALCCOLUMNHERE>", sRawNumCalc)

                    objCT = New StringTokenizer(strRETURNCalc, """", """""")
                    strRETURNCalc = objCT.ExpressionTokenized

                    ' Parked occurrences come back, the argument forms now with "|" around the
                    ' name whether or not they had it before.
                    strRETURNCalc = Replace(strRETURNCalc, "<GETCALCTOKEN>", mobjSheetSource.Name & "!" & objTmpStaticColumn.Name)
                    strRETURNCalc = Replace(strRETURNCalc, "<GETCALCTOKEN2>", ", |" & objTmpStaticColumn.Name & "|, ")
                    strRETURNCalc = Replace(strRETURNCalc, "<GETCALCTOKEN3>", ", |" & objTmpStaticColumn.Name & "|)")
                Else
                    ' For measure columns |name| becomes name plus suffix, so with suffix "_2" the
                    ' operand |Sales| becomes Sales_2. Existing name-plus-suffix text is parked
                    ' first so it is not suffixed twice.
                    strRETURNCalc = Replace(strRETURNCalc, objTmpStaticColumn.Name & renderColumn.GroupSuffix, "<GETCALCTOKEN>")
                    strRETURNCalc = Replace(strRETURNCalc, "|" & objTmpStaticColumn.Name & "|", objTmpStaticColumn.Name & renderColumn.GroupSuffix)
                    strRETURNCalc = Replace(strRETURNCalc, "<GETCALCTOKEN>", objTmpStaticColumn.Name & renderColumn.GroupSuffix)
                End If
            End If
        Next

        'We now iterate through the calcs dealing with any calcs in the calc i.e. recursive 
        For Each objTmpCalcColumn In mobjColumnSet.CalcColumns
            ' Calc columns are handled after every data column, so a nested calc's expanded text
            ' is processed from scratch in the recursive call.
            If InStr(strRETURNCalc, "|" & objTmpCalcColumn.Name & "|") > 0 Then
                blnIsAReportColumn = False
                For Each objTmpReportColumn In mobjReportDef.MeasureColumns
                    If objTmpReportColumn.Name = objTmpCalcColumn.Name Then
                        blnIsAReportColumn = True
                    End If
                Next
                If Not blnIsAReportColumn Then      'Not Measure column
                    ' The non-measure calc's raw Calculation is inlined in parentheses, all "|"
                    ' are stripped and the text is untokenized before the recursive call, which
                    ' tokenizes and delimits it again. The result is then retokenized for the
                    ' remaining calc columns.
                    strRETURNCalc = Replace(strRETURNCalc, "|" & objTmpCalcColumn.Name & "|", "(" & objTmpCalcColumn.Calculation & ")")
                    strRETURNCalc = Replace(strRETURNCalc, "|", "")
                    strRETURNCalc = objCT.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(strRETURNCalc)


                    strRETURNCalc = GetCalc(renderColumn, strRETURNCalc)

                    objCT = New StringTokenizer(strRETURNCalc, """", """""")
                    strRETURNCalc = objCT.ExpressionTokenized
                Else
                    ' Same suffix rewrite as for data columns, for calcs that are themselves
                    ' rendered as measures.
                    strRETURNCalc = Replace(strRETURNCalc, objTmpCalcColumn.Name & renderColumn.GroupSuffix, "<GETCALCTOKEN>")
                    strRETURNCalc = Replace(strRETURNCalc, "|" & objTmpCalcColumn.Name & "|", objTmpCalcColumn.Name & renderColumn.GroupSuffix)
                    strRETURNCalc = Replace(strRETURNCalc, "<GETCALCTOKEN>", objTmpCalcColumn.Name & renderColumn.GroupSuffix)
                End If
            End If
        Next

        'Finally, convert tokens BACK and remove the tokenization delimiters
        strFinalCalc = strRETURNCalc
        ' All "|" delimiters are removed before the tokenizer restores the original text, giving
        ' the finished formula without a leading "=".
        strFinalCalc = Replace(strFinalCalc, "|", "")
        'We need to restore quotes here too
        strFinalCalc = objCT.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(strFinalCalc)

        If String.IsNullOrEmpty(recursiveCalc) AndAlso TypeOf renderColumn.NativeColumnSetColumn Is CalcColumn Then
            If CType(renderColumn.NativeColumnSetColumn, CalcColumn).IsVariance Then
                ' Variance calcs are negated and scaled by the sign control, so flipping XLG_SC
                ' reverses them as well. Only the outermost call wraps, not the one that expands a
                ' calc column outside the report.
                strFinalCalc = "-XLG_SC*(" & strFinalCalc & ")"
            End If
        End If

        Return strFinalCalc
    End Function

    ''' <summary>
    ''' Builds the formula for a raw-number column and always prefixes it with "="; with no
    ''' identifier columns the result is just "=". From version 13000 it multiplies XLG_SC by a
    ''' SUMIFS over every identifier column plus group and page criteria. At lower versions it uses
    ''' INDEX/MATCH on the first identifier column, taking the first matching row only, wrapped in
    ''' IF tests. It then prefixes the optional what-if multiplier, the optional switchboard test
    ''' and XLG_SC.
    ''' </summary>
    Private Function GetRawNumberCalc(ByVal renderColumn As RenderColumn) As String
        GetRawNumberCalc = ""
        Dim lngExcelVersion As Long = mobjSheetSource.Application.Version
        If mobjColumnSet.IdentifierColumns.Length > 0 Then
            If lngExcelVersion >= 13000 Then
                ' For sheet Data, column Amount and identifier Code the result is
                ' "=XLG_SC*(SUMIFS(Data!Amount, Data!Code, Code))".
                GetRawNumberCalc = "(" _
                                & "SUMIFS(" & mobjSheetSource.Name & "!" & renderColumn.NativeColumnSetColumn.Name
                For Each objIDColumn As StaticColumn In mobjColumnSet.IdentifierColumns
                    GetRawNumberCalc &= ", " & mobjSheetSource.Name & "!" & objIDColumn.Name & ", " & objIDColumn.Name
                Next
                ' SumIfs: add horizontal breakdown if applicable
                If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
                    GetRawNumberCalc &= ", " & mobjSheetSource.Name & "!" & mobjReportDef.HorizontalGroupByColumn.Name _
                            & ", " & """" & renderColumn.GroupData & """"
                End If
                ' SumIfs: add page field breakdown if applicable
                If Not mobjReportDef.PageField Is Nothing Then
                    GetRawNumberCalc &= ", " & mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name _
                            & ", " & "IF(" & "XLGENIE_PageField" & " = ""(All)""," & mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name & ", " & "XLGENIE_PageField" & ")"
                End If
                GetRawNumberCalc &= "))"
                GetRawNumberCalc = "XLG_SC*" & GetRawNumberCalc
            ElseIf lngExcelVersion >= 12 Then
                'Wrap sum ifs to handle a dup ID in columnset
                Dim strTemp As String
                Dim strTemp1 As String
                Dim strTemp2 As String

                strTemp = "INDEX({0},MATCH({1},{2},0),1)"
                ' Passing "{0}" as the first argument keeps a slot in the template, giving
                ' "INDEX({0},MATCH(Code,Data!Code,0),1)". That template is then filled with the
                ' value column, the group column and the page field column.
                strTemp = String.Format(strTemp, "{0}", mobjColumnSet.IdentifierColumns(0).Name, mobjSheetSource.Name & "!" _
                               & mobjColumnSet.IdentifierColumns(0).Name)
                GetRawNumberCalc = String.Format(strTemp, mobjSheetSource.Name & "!" & renderColumn.NativeColumnSetColumn.Name)

                'Should we look up by group by column??
                If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
                    strTemp1 = String.Format(strTemp, mobjSheetSource.Name & "!" _
                             & mobjReportDef.HorizontalGroupByColumn.Name)
                    ' The value is kept only when the group column at the matched row equals this
                    ' copy's header literal, and is 0 otherwise.
                    strTemp1 &= "=" & """" & renderColumn.GroupData & """"
                    GetRawNumberCalc = String.Format("IF({0},{1}, 0)", strTemp1, GetRawNumberCalc)
                End If
                ' SumIfs: add page field breakdown if applicable
                If Not mobjReportDef.PageField Is Nothing Then
                    strTemp2 = String.Format(strTemp, mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name)
                    strTemp1 = "=IF({0},{1},{2})"
                    strTemp1 = String.Format(strTemp1, "XLGENIE_PageField" & "=""(All)""",
                                             String.Format(strTemp, mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name),
                                             "XLGENIE_PageField")
                    ' This forms "lookup=IF(XLGENIE_PageField="(All)",lookup,XLGENIE_PageField)",
                    ' which is true either for "(All)" (the lookup compared with itself) or when
                    ' the row's page value equals the selection.
                    strTemp2 &= strTemp1
                    GetRawNumberCalc = String.Format("IF({0},{1}, 0)", strTemp2, GetRawNumberCalc)
                End If

                ' The switchboard factor is 1 when "{name}" is found in the XLG_SWBCTRLDAT lookup
                ' for XLG_SWBCTRL and 0 otherwise, which zeroes columns not listed for the current
                ' switch.
                GetRawNumberCalc = IIf(mblnSupportWhatIFs, WHATIF_MULTIPLIER_FORMULA & "*", "") _
                         & IIf(mblnSupportColumnSwitchBoard, "IF(ISERROR( FIND(""{" & renderColumn.NativeColumnSetColumn.Name _
                         & "}"", VLOOKUP(XLG_SWBCTRL,XLG_SWBCTRLDAT,2,0))), 0,1)*", "") _
                         & SIGNCONTROL_NAMED_RANGE & "*(" & GetRawNumberCalc & ")"
            Else
                'Wrap sum ifs to handle a dup ID in columnset
                Dim strTempIndex As String
                Dim strTemp2Index As String
                Dim strTemp3Index As String
                Dim strTemp4Index As String

                strTempIndex = "INDEX({0},MATCH({1},{2},0),1)"
                strTempIndex = String.Format(strTempIndex, "{0}", mobjColumnSet.IdentifierColumns(0).Name, mobjSheetSource.Name & "!" _
                               & mobjColumnSet.IdentifierColumns(0).Name)
                GetRawNumberCalc = String.Format(strTempIndex, mobjSheetSource.Name & "!" & renderColumn.NativeColumnSetColumn.Name)

                'Should we look up by group by column??
                If Not mobjReportDef.HorizontalGroupByColumn Is Nothing Then
                    strTemp2Index = String.Format(strTempIndex, mobjSheetSource.Name & "!" _
                             & mobjReportDef.HorizontalGroupByColumn.Name)
                    strTemp2Index &= "=" & """" & renderColumn.GroupData & """"
                    GetRawNumberCalc = String.Format("IF({0},{1}, 0)", strTemp2Index, GetRawNumberCalc)
                End If
                ' SumIfs: add page field breakdown if applicable
                If Not mobjReportDef.PageField Is Nothing Then
                    strTemp3Index = String.Format(strTempIndex, mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name)
                    strTemp4Index = "=IF({0},{1},{2})"
                    strTemp4Index = String.Format(strTemp4Index, "XLGENIE_PageField" & "=""(All)""",
                                             String.Format(strTempIndex, mobjSheetSource.Name & "!" & mobjReportDef.PageField.Name),
                                             "XLGENIE_PageField")
                    strTemp3Index &= strTemp4Index
                    GetRawNumberCalc = String.Format("IF({0},{1}, 0)", strTemp3Index, GetRawNumberCalc)
                End If

                ' Here the switchboard lookup searches for the bare name in a range spanning the
                ' first visible column and the next one, converted by GetXLCol, from row 2 to row
                ' Switches.Length + 1. For example, three switches give rows 2 to 4.
                GetRawNumberCalc = IIf(mblnSupportWhatIFs, WHATIF_MULTIPLIER_FORMULA & "*", "") _
                         & IIf(mblnSupportColumnSwitchBoard, "IF(ISERROR( FIND(""" & renderColumn.NativeColumnSetColumn.Name _
                         & """, VLOOKUP(XLG_SWBCTRL," & GetXLCol(CInt(FirstVisibleColumn.ColumnNumber)) & 2 & ":" _
                         & GetXLCol(CInt(FirstVisibleColumn.ColumnNumber + 1)) _
                         & (mobjReportDef.ColumnSwitchBoard.Switches.Length + 1) & ",2,0))), 0,1)*", "") _
                         & SIGNCONTROL_NAMED_RANGE & "*(" & GetRawNumberCalc & ")"
            End If
        End If

        ' The leading "=" is stripped again by GetCalc when this text is inlined into a calc.
        GetRawNumberCalc = "=" & GetRawNumberCalc
    End Function

    ''' <summary>
    ''' Case-insensitive match against the defined LeftColumns only, not the identifier, group-by or
    ''' modify-cell columns inserted during initialisation.
    ''' </summary>
    Private Function IsLeftColumn(ByVal reportColumn As ReportColumn) As Boolean
        Dim blnIsLeftColumn As Boolean = False
        For Each objReportDefColumn In mobjReportDef.LeftColumns
            If objReportDefColumn.Name.ToUpper() = reportColumn.Name.ToUpper() Then
                blnIsLeftColumn = True
            End If
        Next
        IsLeftColumn = blnIsLeftColumn
    End Function

    ''' <summary>
    ''' Data columns are searched before calc columns, so a data column wins when both share a name.
    ''' The match is case-sensitive, and the result is Nothing when neither list has the name.
    ''' </summary>
    Private Function GetNativeColumnSetColumn(ByVal columnID As String) As ColumnBase
        Dim lblnFoundOne As Boolean
        GetNativeColumnSetColumn = Nothing
        lblnFoundOne = False
        For Each objColumn As ColumnBase In mobjColumnSet.DataColumns
            If objColumn.Name = columnID Then
                GetNativeColumnSetColumn = objColumn
                lblnFoundOne = True
                Exit For
            End If
        Next
        If Not lblnFoundOne Then
            For Each objColumn As ColumnBase In mobjColumnSet.CalcColumns
                If objColumn.Name = columnID Then
                    GetNativeColumnSetColumn = objColumn
                    lblnFoundOne = True
                    Exit For
                End If
            Next
        End If
    End Function


    ''' <summary>
    ''' The loop does not stop at a match, so the last matching column's number is returned; with
    ''' horizontal grouping that is the last group's copy. The result is 0 when nothing matches and
    ''' comes back boxed as an Object.
    ''' </summary>
    Public Function GetColumnNumber(ByVal columnName As String) As Object
        Dim lngColumnNumber As Long = 0
        For Each objColumn As RenderColumn In ColumnList
            If Not objColumn.NativeColumnSetColumn Is Nothing Then
                If objColumn.NativeColumnSetColumn.Name = columnName Then
                    lngColumnNumber = objColumn.ColumnNumber
                End If
            End If
        Next
        Return lngColumnNumber
    End Function

    ''' <summary>
    ''' Numbers equal list positions, so this returns the same column as ColumnList(columnNumber -
    ''' 1), or Nothing when the number is out of range.
    ''' </summary>
    Public Function GetRenderColumnFromColumnNumber(ByVal columnNumber As Long) As RenderColumn
        Dim objReturnRenderColumn As RenderColumn
        For Each objReturnRenderColumn In ColumnList
            If objReturnRenderColumn.ColumnNumber = columnNumber Then
                GetRenderColumnFromColumnNumber = objReturnRenderColumn
                Exit Function
            End If
        Next
        GetRenderColumnFromColumnNumber = Nothing
    End Function

    ''' <summary>
    ''' Rebuilt on every read. A render column is added once for each measure sharing its native
    ''' column's name, so group copies and hidden data columns all appear, and duplicate measure
    ''' names give duplicate entries.
    ''' </summary>
    Public ReadOnly Property SubtotalledColumns As List(Of RenderColumn)
        Get
            Dim lstSubtotalledColumns As New List(Of RenderColumn)
            For Each objRenderColumn As RenderColumn In ColumnList
                For Each objReportColumn As ReportColumn In mobjReportDef.MeasureColumns
                    If Not objRenderColumn.NativeColumnSetColumn Is Nothing AndAlso objReportColumn.Name = objRenderColumn.NativeColumnSetColumn.Name Then
                        lstSubtotalledColumns.Add(objRenderColumn)
                    End If
                Next
            Next
            Return lstSubtotalledColumns
        End Get
    End Property

End Class
