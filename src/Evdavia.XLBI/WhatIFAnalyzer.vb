' Reads the named ranges of a generated report worksheet to find which measure columns and which
' row groups can take a what-if adjustment. It then rewrites per-row, pipe-separated parameter
' strings to apply a percentage change. The constructor runs the column, group and data-level
' scans in that order, and only when IsValidGenieWorksheet accepts the sheet; otherwise both lists
' stay empty. Each column supplies its slot within the parameter string, each grouping supplies a
' row span, and the data level restricts edits to rows at that outline depth. Both public methods
' switch Excel to manual calculation while writing and back to automatic afterwards.
Imports System.Security.Cryptography

Public Class WhatIFAnalyzer

#Region " Private Instance Variables "
    Private mobjRepSheet As Object
    Private mlstColumns As New List(Of WhatIFColumn)
    Private mlstGroupings As New List(Of WhatIFGrouping)
    ''' <summary>
    ''' Outline level of the rows the what-if methods rewrite; stays 0 when the sheet fails
    ''' validation.
    ''' </summary>
    Private mlngDataLevel As Long

#End Region

#Region " Constructors "
    Public Sub New(ByVal worksheet As Object)
        mobjRepSheet = worksheet
        If IsValidGenieWorksheet(worksheet) Then
            DetermineAnalyzableColumns()
            DetermineAnalyzableGroups()
            DetermineDataLevel()
        End If
    End Sub
#End Region

#Region " Public Properties "
    Public ReadOnly Property AnalyzableColumns() As List(Of WhatIFColumn)
        Get
            Return mlstColumns
        End Get
    End Property

    Public ReadOnly Property AnalyzableGroups() As List(Of WhatIFGrouping)
        Get
            Return mlstGroupings
        End Get
    End Property
#End Region

#Region " Private Methods "
    Private Sub DetermineDataLevel()
        Dim objGroupByCol As Object
        Dim lngLevelScanCounter As Integer
        Try
            ' Each XLGENIE_GROUPBYn name that resolves raises the level to n. The first name that
            ' fails throws, and the catch ends the scan. With GROUPBY1 and GROUPBY2 present, the
            ' loop stops at 2 and the increment after the Try gives 3. With no names the result is
            ' 1, and at most it is 21.
            For lngLevelScanCounter = 1 To 20
                objGroupByCol = mobjRepSheet.Names(String.Format("XLGENIE_GROUPBY{0}", lngLevelScanCounter)).RefersToRange
                mlngDataLevel = lngLevelScanCounter
            Next
        Catch ex As Exception
            'this means, we tried something above the highest level => ignore exception
        End Try
        mlngDataLevel += 1
    End Sub

    Private Sub DetermineAnalyzableColumns()
        Dim objTemplateRowCell As Object
        Dim strDescription As String = ""
        Dim objDataRowTemplateRow As Object
        Dim objFirstMeasureCol As Object
        Dim objColumnHeadingsRow As Object
        Dim objWhatIfColumns As Object
        Dim objEnumerator As Object
        Dim objDescriptionCell As Object
        Dim objControlCell As Object
        objWhatIfColumns = mobjRepSheet.Range("XLG_WI_COL")
        objDataRowTemplateRow = mobjRepSheet.Range("XLGENIE_DATAROW_TEMPLATE_ROW")
        objFirstMeasureCol = mobjRepSheet.Range("XLGENIE_FIRST_MEASURE_COL")
        objColumnHeadingsRow = mobjRepSheet.Range("XLGENIE_COLUMNHEADINGS_ROW")
        '*** loop through all columns from the first measure column on
        For objEnumerator = objFirstMeasureCol.Column To mobjRepSheet.UsedRange.Column + mobjRepSheet.UsedRange.Columns.Count - 1
            ' Scans from the first measure column to the last used column. Cells(1, n) is relative
            ' to XLG_WI_COL, and a non-empty value marks the column as analyzable. That value is
            ' also the column's 1-based slot in each row's parameter string.
            objControlCell = objWhatIfColumns.Cells(1, objEnumerator)
            If CStr(objControlCell.Value) <> "" Then
                '*** this is an analyzable column
                objTemplateRowCell = mobjRepSheet.Cells(objDataRowTemplateRow.Row, objEnumerator)
                ' Marked columns whose data-row template cell has no formula are skipped.
                If objTemplateRowCell.Formula <> "" Then
                    '*** check for a merged heading above the column heading
                    If objColumnHeadingsRow.Row > 1 Then
                        ' A heading merged over more than one column, just above the column
                        ' heading, becomes a prefix. For example, 'Sales' merged above 'Q1' gives
                        ' the description 'Sales Q1'.
                        If mobjRepSheet.Cells(objColumnHeadingsRow.Row - 1, objEnumerator).MergeArea.Columns.Count > 1 Then
                            objDescriptionCell = mobjRepSheet.Cells(objColumnHeadingsRow.Row - 1, objEnumerator)
                            strDescription = objDescriptionCell.MergeArea.Cells(1, 1).Value & " "
                        Else
                            strDescription = ""
                        End If
                    End If
                    '*** add column to list
                    mlstColumns.Add(New WhatIFColumn() With {.Description = strDescription & mobjRepSheet.Cells(objColumnHeadingsRow.Row, objEnumerator).Value, _
                                                             .Column = CInt(CStr(objControlCell.Value))})
                End If
            End If
        Next
    End Sub

    Private Sub DetermineAnalyzableGroups()
        Dim objSignControlColumn As Object
        Dim objVisibleColumn As Object
        Dim objDataStartRow As Object
        Dim objCurrentGrouping As WhatIFGrouping = Nothing
        Dim objEnumerator As Object
        Dim blnIsGroupBase As Boolean
        'find all outline levels (grouping levels)
        objVisibleColumn = mobjRepSheet.Range("XLGENIE_FIRST_VISIBLE_COL")
        objSignControlColumn = mobjRepSheet.Range("XLG_SC")
        objDataStartRow = mobjRepSheet.Range("XLGENIE_DATASTART_ROW")
        ' Walks from the data start row to the row returned by
        ' modExcel.GetUsedRowsIncludingUnusedFirstRows. Level-1 rows whose XLG_SC value is 1 or -1
        ' open a new grouping. Other level-1 rows neither open nor extend one, and deeper rows
        ' move the open grouping's DataEndRow down.
        For objEnumerator = objDataStartRow.Row To modExcel.GetUsedRowsIncludingUnusedFirstRows(mobjRepSheet)
            If mobjRepSheet.Rows(objEnumerator).OutlineLevel = 1 Then
                blnIsGroupBase = Val(CStr(mobjRepSheet.Cells(objEnumerator, objSignControlColumn.Column).Value)) = 1
                If blnIsGroupBase Or Val(CStr(mobjRepSheet.Cells(objEnumerator, objSignControlColumn.Column).Value)) = -1 Then
                    ' A finished group is kept when it has at least one data row.
                    If (objCurrentGrouping IsNot Nothing) AndAlso (objCurrentGrouping.DataEndRow >= objCurrentGrouping.DataStartRow) Then mlstGroupings.Add(objCurrentGrouping)
                    objCurrentGrouping = New WhatIFGrouping
                    objCurrentGrouping.Description = mobjRepSheet.Cells(objEnumerator, objVisibleColumn.Column).Value
                    objCurrentGrouping.GroupRow = objEnumerator
                    ' Data rows begin just below the header. A header on row 10 followed by deeper
                    ' rows 11 to 14 gives GroupRow 10, DataStartRow 11 and DataEndRow 14.
                    objCurrentGrouping.DataStartRow = objEnumerator + 1
                End If
            Else
                objCurrentGrouping.DataEndRow = objEnumerator
            End If
        Next
        ' Keeps the last open grouping, since no later header closes it.
        If (objCurrentGrouping IsNot Nothing) AndAlso (objCurrentGrouping.DataEndRow >= objCurrentGrouping.DataStartRow) Then mlstGroupings.Add(objCurrentGrouping)
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Writes one column's factor into every qualifying row of the group and returns True.
    ''' </summary>
    Public Function WhatIFAnalyzeGroupColumn(ByVal group As WhatIFGrouping, ByVal column As WhatIFColumn, ByVal value As Long)
        Dim lngRow As Long
        Dim objAllControls As Object
        Dim strEnumerator As String
        Dim strTmp As String
        Dim strArray() As String
        '*** xlCalculationManual
        mobjRepSheet.Application.Calculation = xlCalculationManual
        objAllControls = mobjRepSheet.Range("XLG_WIF_PRM")
        For lngRow = group.DataStartRow To group.DataEndRow
            ' Cells(lngRow, 1) is relative to the XLG_WIF_PRM range, and rows with an empty
            ' parameter string are left as they are.
            strTmp = objAllControls.Cells(lngRow, 1).Value
            If Not String.IsNullOrEmpty(strTmp) Then
                '*** check if line is visible
                If mobjRepSheet.Rows(lngRow).OutlineLevel = mlngDataLevel Then
                    ' Only rows whose outline level equals the data level are rewritten; rows at
                    ' other levels inside the span keep their strings.
                    strArray = Split(strTmp, "|")
                    ' The percentage becomes a multiplier: value 15 gives '1.15' and -20 gives
                    ' '0.80'. Column is 1-based, so Column 3 replaces the third entry.
                    strArray(column.Column - 1) = Format(1 + (value / 100), "0.00")
                    strTmp = ""
                    ' Rejoins the entries with '|' in their original order.
                    For Each strEnumerator In strArray
                        If strTmp <> "" Then strTmp = strTmp & "|"
                        strTmp = strTmp & strEnumerator
                    Next
                    objAllControls.Cells(lngRow, 1).Value = strTmp
                End If
            End If
        Next
        ' Restores automatic calculation, so the sheet recalculates after all writes instead of
        ' after each one.
        mobjRepSheet.Application.Calculation = xlCalculationAutomatic
        Return True
    End Function

    ''' <summary>
    ''' Uses the same row walk as WhatIFAnalyzeGroupColumn, but every entry of each qualifying row
    ''' receives the factor.
    ''' </summary>
    Public Function WhatIFAnalyzeGroup(ByVal group As WhatIFGrouping, ByVal value As Long)
        Dim lngRow As Long
        Dim objAllControls As Object
        Dim strEnumerator As String
        Dim strTmp As String
        Dim strArray() As String
        Dim intIndex As Integer
        objAllControls = mobjRepSheet.Range("XLG_WIF_PRM")
        '*** xlCalculationManual
        mobjRepSheet.Application.Calculation = xlCalculationManual
        '*** loop through all data rows in group = r1c1+1 until next row that has outline level = 1
        For lngRow = group.DataStartRow To group.DataEndRow
            strTmp = objAllControls.Cells(lngRow, 1).Value
            If Not String.IsNullOrEmpty(strTmp) Then
                '*** check if line is visible
                If mobjRepSheet.Rows(lngRow).OutlineLevel = mlngDataLevel Then
                    strArray = Split(strTmp, "|")
                    '*** set all values to the given value
                    For intIndex = 0 To strArray.Length - 1
                        ' For example, '1.00|1.05|0.90' with value 10 becomes '1.10|1.10|1.10'.
                        strArray(intIndex) = Format(1 + (value / 100), "0.00")
                    Next
                    strTmp = ""
                    For Each strEnumerator In strArray
                        If strTmp <> "" Then strTmp = strTmp & "|"
                        strTmp = strTmp & strEnumerator
                    Next
                    objAllControls.Cells(lngRow, 1).Value = strTmp
                End If
            End If
        Next
        ' Returns the workbook to automatic calculation once all rows in the span are written.
        mobjRepSheet.Application.Calculation = xlCalculationAutomatic
        Return True
    End Function

#End Region

End Class
