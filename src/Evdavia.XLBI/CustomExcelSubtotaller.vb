Option Explicit On
''' <summary>
''' Groups and subtotals sheet rows without Excel's own subtotal command. Subtotal rows are
''' first written below the data, then moved into place by sorting on a scratch column.
''' </summary>
Public Class CustomExcelSubtotaller

    Public Enum SubtotalPosition
        Top = 1
        Bottom = 2
    End Enum

    ''' <summary>
    ''' groupByCols lists the grouping columns, outermost first. Rows endRow+1 onward are
    ''' overwritten by the new subtotal rows before the sort, so the block grows by one row per
    ''' subtotal.
    ''' </summary>
    Public Sub Subtotal(workSheet As Object,
                        ByVal startRow As Long,
                         ByVal endRow As Long,
                         ByVal groupByCols() As Long,
                         ByVal subtotalPos As SubtotalPosition,
                         Optional ByVal subtotalCols() As Long = Nothing)

        'Replicates Excel's SUBTOTAL capability
        'Was created to work around total rows in tabular reports
        'which are "Excel aware" and comprise a formula (present on 
        'first row of block) which generates a figure for all
        'the rows in the block. Custom coded subtotal rows insert
        'blank rows right in the middle of the block breaking the
        'Excel formulae in the total row

        'Declarations
        Dim table() As Coord
        Dim SortedItems() As SortItem
        Dim SortedItemsCount As Long
        Dim SortedItemsStartIndex As Long
        Dim i As Long
        Dim j As Long
        Dim x As Long
        Dim LB As Long
        Dim UB As Long
        Dim ColumnNr As Long
        Dim bottom_row As Long
        Dim Tmp As String
        Dim State As String
        Dim WalkTheTable As Boolean
        Dim RootBottomIndex As Long
        Dim SUBTOTAL_top_row As Long
        Dim SUBTOTAL_bottom_row As Long
        Dim ScratchCol As Long
        Dim SummaryColumn As Long
        Dim DimCounter As Long
        Dim TmpLong As Object


        Dim SubtotalDown As Boolean = (subtotalPos = SubtotalPosition.Bottom)
        Dim overall_starting_row As Long = startRow
        Dim overall_ending_row As Long = endRow

        'set row summary position
        With workSheet.Outline
            .AutomaticStyles = False
            If Not SubtotalDown Then
                ' 0 puts the outline summary row above each group and 1 below it, so the
                ' expand button sits on the subtotal row.
                .SummaryRow = 0
            Else
                .SummaryRow = 1
            End If
            .SummaryColumn = -4152
        End With


        ' One past the last used column, so it lies beyond the data.
        ScratchCol = workSheet.UsedRange.Column + workSheet.UsedRange.Columns.Count


        'Create basic table structure
        ReDim table(0)
        table(0) = New Coord
        table(0).Desc = "ROOT"
        table(0).StartRow = overall_starting_row
        table(0).EndRow = overall_ending_row

        'Set sort table start index
        SortedItemsStartIndex = table(0).StartRow

        'Define SortedItems table over entire range
        ReDim SortedItems(table(0).EndRow)
        ' The index equals the sheet row, and SortKey starts as that row. Indices below
        ' startRow stay Nothing and are never read.
        For i = table(0).StartRow To table(0).EndRow
            SortedItems(i) = New SortItem
            SortedItems(i).SortKey = i
        Next

        ' The next free index is also the first sheet row below the data, so an appended item
        ' at index n is later written to row n.
        SortedItemsCount = table(0).EndRow + 1

        'Set bottom index of sort table so far
        RootBottomIndex = SortedItemsCount - 1


        'Enumerate coordinates and push into coord array table
        For DimCounter = LBound(groupByCols) To UBound(groupByCols)
            ColumnNr = groupByCols(DimCounter)

            ' For the first column the only block is ROOT. After that, the blocks are those of
            ' the previous grouping column over the whole range.
            For j = LBound(table) To UBound(table)

                'Set current working range
                With table(j)
                    ' The sentinel makes the first row scanned always open a new group.
                    State = "<SOMEJUNK>"

                    LB = .StartRow
                    UB = .EndRow
                    If SubtotalDown Then
                        ' Scanning upward, a value change marks the last row of a block.
                        ' Example: rows 2-5 holding A,A,B,B get keys 2,3,4(subtotal
                        ' A),5,6,7(subtotal B).
                        For i = UB To LB Step -1

                            Tmp = workSheet.Cells(i, ColumnNr).Value
                            If Tmp <> State Then
                                ReDim Preserve SortedItems(SortedItemsCount)
                                SortedItems(SortedItemsCount) = New SortItem

                                'Set sortkey below the current block
                                SortedItems(SortedItemsCount).SortKey = SortedItems(i).SortKey + 1

                                'Set description
                                SortedItems(SortedItemsCount).Desc = Tmp

                                'setting column nr
                                SortedItems(SortedItemsCount).ColNr = ColumnNr

                                'set tree depth
                                SortedItems(SortedItemsCount).Level = _
                                DimCounter + 1

                                'bump sort-key of the items that follow
                                For x = i + 1 To SortedItemsCount - 1
                                    ' Items at or after the new position move down one, which
                                    ' leaves room for the subtotal key.
                                    If SortedItems(x).SortKey >= SortedItems(SortedItemsCount).SortKey Then
                                        SortedItems(x).SortKey += 1
                                    End If
                                Next

                                SortedItemsCount += 1
                            End If
                            State = Tmp
                        Next

                    Else
                        ' The subtotal takes the key of the block's first row, and that row
                        ' and the rows after it move down. Example: rows 2-5 holding A,A,B,B
                        ' end with keys 2(subtotal A),3,4,5(subtotal B),6,7.
                        For i = LB To UB

                            Tmp = workSheet.Cells(i, ColumnNr).Value
                            If Tmp <> State Then

                                ReDim Preserve SortedItems(SortedItemsCount)
                                SortedItems(SortedItemsCount) = New SortItem

                                'take over the sortkey of the first row of the block
                                SortedItems(SortedItemsCount).SortKey = SortedItems(i).SortKey

                                'Set description
                                SortedItems(SortedItemsCount).Desc = Tmp

                                'setting column nr
                                SortedItems(SortedItemsCount).ColNr = ColumnNr

                                'set tree depth
                                SortedItems(SortedItemsCount).Level = _
                                DimCounter + 1

                                'move the first row of the block down
                                SortedItems(i).SortKey += 1

                                'bump sort-key of the items that follow
                                For x = i + 1 To RootBottomIndex
                                    If SortedItems(x).SortKey >= SortedItems(SortedItemsCount).SortKey Then
                                        SortedItems(x).SortKey += 1
                                    End If
                                Next

                                SortedItemsCount += 1

                            End If
                            State = Tmp


                        Next
                    End If

                End With
            Next

            'Get Coords for next coord (if any), each within a block of this one so that no block
            'spans a change of an outer grouping column
            Dim blocks As New List(Of Coord)
            For j = LBound(table) To UBound(table)
                blocks.AddRange(GetCoords(workSheet, ColumnNr, table(j).StartRow, table(j).EndRow))
            Next
            table = blocks.ToArray()

            'Set bottom index of sort table so far
            RootBottomIndex = SortedItemsCount - 1
        Next


        'Write sort keys to the scratch col and descriptions to the subtotal rows
        For i = SortedItemsStartIndex To UBound(SortedItems)
            ' The sheet sort uses these keys to interleave the subtotal rows placed below the
            ' data with the data rows.
            workSheet.Cells(i, ScratchCol).Value = SortedItems(i).SortKey
            If SortedItems(i).Desc <> "" Then
                ' The apostrophe makes Excel keep the description as literal text, so values
                ' that look like numbers or formulas are not converted.
                workSheet.Cells(i, SortedItems(i).ColNr).Value = "'" & SortedItems(i).Desc
            End If
        Next i


        'Sort on scratch col
        workSheet.Sort.SortFields.Clear()
        ' The range runs to the last used row. Rows below with a blank scratch cell stay at
        ' the bottom, because Excel sorts blanks last.
        workSheet.Sort.SortFields.Add(Key:=workSheet.Range(GetXLCol(ScratchCol) & overall_starting_row & ":" & _
            GetXLCol(ScratchCol) & modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(workSheet)), _
            SortOn:=xlSortOnValues, Order:=xlAscending, DataOption:=xlSortNormal)
        With workSheet.Sort
            .SetRange(workSheet.Range("A" & overall_starting_row & ":" _
            & GetXLCol(ScratchCol) & modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(workSheet)))
            .Header = 2 ' xlNo
            .MatchCase = False
            .Orientation = xlTopToBottom
            .SortMethod = xlPinYin
            .Apply()
        End With


        'flag to stop sorting the table
        WalkTheTable = False


        'start from the bottom of the table
        bottom_row = UBound(SortedItems)
        ' This bubble sort brings the in-memory order into line with the sheet. Afterwards,
        ' index order follows SortKey, and each SortKey is the item's sheet row, which the
        ' grouping passes use as row numbers.
        Do While Not WalkTheTable
            WalkTheTable = True
            For i = SortedItemsStartIndex To bottom_row
                If i < bottom_row Then
                    If SortedItems(i).SortKey > SortedItems(i + 1).SortKey Then
                        'Exchange with next row in table

                        'sort key
                        TmpLong = SortedItems(i).SortKey
                        SortedItems(i).SortKey = SortedItems(i + 1).SortKey
                        SortedItems(i + 1).SortKey = TmpLong


                        'column nr
                        TmpLong = SortedItems(i).ColNr
                        SortedItems(i).ColNr = SortedItems(i + 1).ColNr
                        SortedItems(i + 1).ColNr = TmpLong


                        'desc
                        TmpLong = SortedItems(i).Desc
                        SortedItems(i).Desc = SortedItems(i + 1).Desc
                        SortedItems(i + 1).Desc = TmpLong


                        'level
                        TmpLong = SortedItems(i).Level
                        SortedItems(i).Level = SortedItems(i + 1).Level
                        SortedItems(i + 1).Level = TmpLong


                        'Reset flag to walk the table again
                        WalkTheTable = False
                    End If
                End If
            Next i


            'Shrink table for next pass
            bottom_row = bottom_row - 1
        Loop

        ' There is one pass per grouping level, outer level first, so Excel nests the later
        ' outlines inside the earlier ones.
        For DimCounter = LBound(groupByCols) To UBound(groupByCols)

            'Init subtotal row boundaries index
            SUBTOTAL_top_row = -1
            SUBTOTAL_bottom_row = -1

            If SubtotalDown Then

                'scan from the bottom of the sort table
                For i = UBound(SortedItems) To SortedItemsStartIndex Step -1

                    ' Level 0 marks data rows and level n marks the subtotal rows of the n-th
                    ' grouping column. Data rows and deeper subtotal rows extend the open
                    ' block. Outer-level subtotal rows neither extend nor close it, so they
                    ' stay outside the range.
                    If SortedItems(i).Level = DimCounter + 1 Then

                        If SUBTOTAL_top_row <> -1 Then

                            'Collapse the previous group
                            workSheet.Range(SUBTOTAL_top_row & ":" & _
                                SUBTOTAL_bottom_row - 1).Group()

                            ' SUBTOTAL(9, ...) sums the range and ignores other SUBTOTAL
                            ' results in it, so deeper-level subtotal rows inside the block
                            ' are not counted twice.
                            If Not subtotalCols Is Nothing Then
                                For Each SummaryColumn In subtotalCols

                                    '=SUBTOTAL(9,B3:B9)
                                    workSheet.Range(GetXLCol(SummaryColumn) & SUBTOTAL_bottom_row).Formula = _
                                    "=SUBTOTAL(9," & _
                                    GetXLCol(SummaryColumn) & SUBTOTAL_top_row & ":" & _
                                    GetXLCol(SummaryColumn) & SUBTOTAL_bottom_row - 1 & ")"

                                Next
                            End If
                        End If

                        'Set top and bottom of block
                        SUBTOTAL_top_row = SortedItems(i).SortKey
                        SUBTOTAL_bottom_row = SortedItems(i).SortKey

                    ElseIf SortedItems(i).Level = 0 Or SortedItems(i).Level > (DimCounter + 1) Then

                        'Before level has ended, simply update the
                        'SUBTOTAL_top_row index
                        SUBTOTAL_top_row = SortedItems(i).SortKey

                    End If
                Next

                'Collapse last category
                If SUBTOTAL_top_row <> -1 Then
                    ' The scan ends without meeting another subtotal row at this level, so the
                    ' final block is closed here.
                    workSheet.Range(SUBTOTAL_top_row & ":" & SUBTOTAL_bottom_row - 1).Group()
                    If Not subtotalCols Is Nothing Then
                        For Each SummaryColumn In subtotalCols
                            workSheet.Range(GetXLCol(SummaryColumn) & SUBTOTAL_bottom_row).Formula = _
                            "=SUBTOTAL(9," & _
                            GetXLCol(SummaryColumn) & SUBTOTAL_top_row & ":" & _
                            GetXLCol(SummaryColumn) & SUBTOTAL_bottom_row - 1 & ")"
                        Next
                    End If
                End If


            Else
                'subtotal other direction-up

                For i = SortedItemsStartIndex To UBound(SortedItems)

                    If SortedItems(i).Level = DimCounter + 1 Then

                        ' In this direction a block is the rows after its subtotal row up to
                        ' the last data or deeper row before the next subtotal at this level.
                        If SUBTOTAL_top_row <> -1 Then

                            'Collapse Subcategory
                            workSheet.Range(SUBTOTAL_top_row + 1 & ":" & SUBTOTAL_bottom_row).Group()

                            If Not subtotalCols Is Nothing Then
                                For Each SummaryColumn In subtotalCols
                                    '=SUBTOTAL(9,B3:B9)
                                    workSheet.Range(GetXLCol(SummaryColumn) & SUBTOTAL_top_row).Formula = _
                                    "=SUBTOTAL(9," & _
                                    GetXLCol(SummaryColumn) & SUBTOTAL_top_row + 1 & ":" & _
                                    GetXLCol(SummaryColumn) & SUBTOTAL_bottom_row & ")"

                                Next
                            End If

                        End If

                        SUBTOTAL_top_row = SortedItems(i).SortKey
                        SUBTOTAL_bottom_row = SortedItems(i).SortKey

                    ElseIf SortedItems(i).Level = 0 Or SortedItems(i).Level > (DimCounter + 1) Then

                        SUBTOTAL_bottom_row = SortedItems(i).SortKey
                    End If
                Next

                'Collapse last category
                If SUBTOTAL_top_row <> -1 Then
                    workSheet.Range(SUBTOTAL_top_row + 1 & ":" & SUBTOTAL_bottom_row).Group()
                    If Not subtotalCols Is Nothing Then
                        For Each SummaryColumn In subtotalCols
                            workSheet.Range(GetXLCol(SummaryColumn) & SUBTOTAL_top_row).Formula = _
                            "=SUBTOTAL(9," & _
                            GetXLCol(SummaryColumn) & SUBTOTAL_top_row + 1 & ":" & _
                            GetXLCol(SummaryColumn) & SUBTOTAL_bottom_row & ")"
                        Next
                    End If
                End If
            End If
        Next

        'delete scratch col
        workSheet.Columns(ScratchCol).Delete()


    End Sub


    ''' <summary>
    ''' Splits StartRow..EndRow into runs of consecutive equal values in ColumnNr, returning one
    ''' Coord per run. Values are compared as strings. It returns Nothing when StartRow exceeds
    ''' EndRow.
    ''' </summary>
    Private Function GetCoords(workSheet As _
                               Object, ColumnNr As Long, StartRow As _
                               Long, EndRow As Long) As Object

        Dim Tmp As String
        Dim i As Long
        Dim State As String
        Dim table() As Coord

        State = "<SOMEJUNK>"

        For i = StartRow To EndRow

            Tmp = workSheet.Cells(i, ColumnNr).Value
            If Tmp <> State Then
                ' An array that was never dimensioned is Nothing, so the first run creates it.
                If table Is Nothing Then
                    ReDim table(0)
                Else
                    ReDim Preserve table(UBound(table) + 1)
                End If
                table(UBound(table)) = New Coord

                table(UBound(table)).Desc = Tmp
                table(UBound(table)).StartRow = i
                table(UBound(table)).EndRow = i
            Else
                table(UBound(table)).EndRow = i
            End If
            State = Tmp
        Next

        GetCoords = table

    End Function

    ''' <summary>
    ''' A run of rows sharing one value in a grouping column.
    ''' </summary>
    Private Class Coord
        Public Desc As String
        Public StartRow As Long
        Public EndRow As Long
    End Class

    ''' <summary>
    ''' One sheet row, either a data row or a subtotal row. SortKey is its target row after
    ''' sorting. Desc and ColNr are set only for subtotal rows.
    ''' </summary>
    Private Class SortItem
        Public SortKey As Long
        Public Desc As String
        Public ColNr As Long
        Public Level As Long
    End Class

End Class
