' Brings a report worksheet up to date with its source data. GetNewData writes each source ID not
' yet in the report as a staging row below the report, then sorts and subtotals those rows.
' InsertDataRowsForExisting1stLevelGroups matches their groups to the report's groups by path IDs,
' copies each block into place and deletes the staging area. GetWSInfo fills the shared fields
' from the sheet's named ranges and must run before the other steps. The two RowGroupCoordinates
' objects track group row spans and are shifted as rows are inserted. Report IDs missing from the
' source are collected at construction and deleted by RemoveDeletedData.
Imports Evdavia.NET.ReportTreeInterfaces
Imports Evdavia.NET.ReportingTrees

Public Class RefreshDataHandler

    ''' <summary>
    ''' RefreshData resets the result to DataUnchanged at its start; it becomes DataChanged just
    ''' before InsertDataRowsForExisting1stLevelGroups copies a block of new rows into the report.
    ''' </summary>
    Public Enum RefreshResultTypes
        DataUnchanged
        DataChanged
    End Enum

    ''' <summary>
    ''' Pairs a node of the new-data tree with the report-tree node that has an equal path ID, as
    ''' set by SetTreeNodeIDs.
    ''' </summary>
    Private Structure NewAndExistingNodeMatch
        Dim NewNode As TreeNode(Of RowGroupCoordinate)
        Dim ReportNode As TreeNode(Of RowGroupCoordinate)
    End Structure

    ''' <summary>
    ''' The report worksheet, held as Object, so every Excel member used on it is resolved late, at
    ''' run time.
    ''' </summary>
    Private mobjRepSheet As Object

    ''' <summary>
    ''' Row where report data begins, read from the XLGENIE_DATASTART_ROW name.
    ''' </summary>
    Private mlngReportDataStartRow As Long
    ''' <summary>
    ''' Set to the last used row plus one. InsertNewRowsIntoRepRows grows it by the number of rows
    ''' it inserts.
    ''' </summary>
    Private mlngReportDataEndRow As Long
    ''' <summary>
    ''' First and last rows of the staging block written by GetNewData. InsertNewRowsIntoRepRows
    ''' moves both down by the number of rows it inserts above them, so the final delete still hits
    ''' the staging rows.
    ''' </summary>
    Private mlngNewDataStartRow As Long
    Private mlngNewDataEndRow As Long
    ''' <summary>
    ''' Group-by columns in level order: index 0 holds the level 1 column. Its Length is the number
    ''' of grouping levels and is used to size both coordinate sets.
    ''' </summary>
    Private marrGroupByCols() As Long
    Private mblnSubtotalAtBottom As Boolean
    Private mlngFirstVisibleCol As Long
    Private mlngFirstMeasureCol As Long
    Private mlngLastCol As Long
    ''' <summary>
    ''' Calculation mode captured in the constructor and put back in RefreshData's Finally block,
    ''' after the manual mode used while rows are inserted.
    ''' </summary>
    Private mlngOrigCalcMethod As Long
    Private mlstGroupByCols As List(Of Long)
    Private mobjRng_SourceID As Object
    Private mobjRng_ReportID As Object
    Private mobjRng_SourceMainGroupBy As Object
    Private mobjRng_DataStartRow As Object
    Private mobjRng_SourceFilterColumn As Object = Nothing
    Private mobjSourceSheet As Object = Nothing
    ''' <summary>
    ''' IDs that are in the report's ID column but not in the source ID column, gathered by
    ''' GetDeletedIDs when the handler is constructed.
    ''' </summary>
    Private mlstDeletedIDS As New List(Of String)

    ''' <summary>
    ''' Row spans of the groups in the existing report and in the staging block. Both are shifted by
    ''' InsertNewRowsIntoRepRows, so later inserts use current rows.
    ''' </summary>
    Private mobjRepDataCoords As RowGroupCoordinates
    Private mobjNewDataCoords As RowGroupCoordinates
    Private mRefreshResult As RefreshResultTypes
    Public ReadOnly Property RefreshResult As RefreshResultTypes
            Get
                Return mRefreshResult
            End Get
        End Property

#Region "Private Functions"

    ''' <summary>
    ''' Compares the first-visible-column text on the new group's start row with the same cell of
    ''' each coordinate yielded by mobjRepDataCoords(1). Returns the first equal one, or Nothing
    ''' when none is equal.
    ''' </summary>
    Private Function GetRepMainGroupMatch(newDataMainGroupCoord As RowGroupCoordinate) As RowGroupCoordinate
        ' find the report row that matches this new data row. This can be run only for 1st level rows 
        Dim repGrpCoord As RowGroupCoordinate
        Dim repVal As String
        Dim newVal As String
        Dim matchCoord As RowGroupCoordinate = Nothing


        newVal = (mobjRepSheet.Cells(newDataMainGroupCoord.StartRow, mlngFirstVisibleCol)).Value
        For Each repGrpCoord In mobjRepDataCoords(1)
            repVal = (mobjRepSheet.Cells(repGrpCoord.StartRow, mlngFirstVisibleCol)).Value
            If repVal = newVal Then
                matchCoord = repGrpCoord
                Exit For
            End If
        Next

        Return matchCoord
    End Function
    ''' <summary>
    ''' Collects the coordinates that follow the given one in CoordinateList, up to the next level 1
    ''' entry. The list order is what makes these the group's inner groups.
    ''' </summary>
    Private Function GetNewDataMainGrpInnerGroups(newDataMainGroupCoord As RowGroupCoordinate) As List(Of RowGroupCoordinate)
        Dim inx As Long
        Dim coords As New List(Of RowGroupCoordinate)
        Dim repGrpCoord As RowGroupCoordinate

        inx = mobjNewDataCoords.CoordinateList.IndexOf(newDataMainGroupCoord)
        For i As Long = inx + 1 To mobjNewDataCoords.CoordinateList.Count - 1
            repGrpCoord = mobjNewDataCoords.CoordinateList(i)
            If repGrpCoord.Level = 1 Then
                ' we have another main group
                Exit For
            Else
                coords.Add(repGrpCoord)
            End If
        Next

        Return coords
    End Function
    ''' <summary>
    ''' Same walk as GetNewDataMainGrpInnerGroups, but over the report's coordinate list.
    ''' </summary>
    Private Function GetRepDataMainGrpInnerGroups(repDataMainGroupCoord As RowGroupCoordinate) As List(Of RowGroupCoordinate)
        Dim inx As Long
        Dim coords As New List(Of RowGroupCoordinate)
        Dim repGrpCoord As RowGroupCoordinate

        inx = mobjRepDataCoords.CoordinateList.IndexOf(repDataMainGroupCoord)
        For i As Long = inx + 1 To mobjRepDataCoords.CoordinateList.Count - 1
            repGrpCoord = mobjRepDataCoords.CoordinateList(i)
            If repGrpCoord.Level = 1 Then
                ' we have another main group
                Exit For
            Else
                coords.Add(repGrpCoord)
            End If
        Next

        Return coords
    End Function
    ''' <summary>
    ''' Only the group's header row, coord.StartRow, is read. Each measure column whose header
    ''' formula matches one of the two SUBTOTAL(9 patterns is rewritten to end at extendRowsRefTo.
    ''' </summary>
    Private Sub FixSubtotals(coord As RowGroupCoordinate, extendRowsRefTo As String)
        ' if we insert rows into a subtotaled range (like 11:14) (the subtotal ends at 14) in the spreadsheet, then the subtotal will need to end at row 17
        ' so fix those subtotal formulas
        Dim formula As String
        Dim ColLet As String
        Dim InxC As Long
        Dim FromRng As String
        Dim ToRng As String
        Dim InxTo As String

        For c As Long = mlngFirstMeasureCol To mlngLastCol
            formula = ""
            ColLet = GetXLCol(c)
            formula = (mobjRepSheet.Cells(coord.StartRow, c)).Formula
            ' The pattern needs the column's own letter on both sides of the colon. For example,
            ' =SUBTOTAL(9,C11:C14) splits at its first colon into "=SUBTOTAL(9,C11:" and "C14)",
            ' and becomes "=SUBTOTAL(9,C11:C17)" when extendRowsRefTo is "17".
            If formula Like "=*SUBTOTAL(9,*" & ColLet & "*:" & ColLet & "*)" Then
                ' it's a subtotal, need to replace "to" cel ref with extend rows ref
                InxC = InStr(formula, ":")
                FromRng = Mid(formula, 1, InxC)
                ToRng = Mid(formula, InxC + 1)
                InxTo = Replace(ToRng, ColLet, "") ' the row only
                InxTo = Replace(InxTo, ")", "") ' the row only
                formula = FromRng & ColLet & extendRowsRefTo & ")"
                mobjRepSheet.Cells(coord.StartRow, c).Formula = formula
            ElseIf formula Like "=*SUBTOTAL(9,*[#]REF[!])" Then

                ' The formula is only rebuilt, from the row under the header down to
                ' extendRowsRefTo, when the group has inner coordinates.
                Dim innerCoords As List(Of RowGroupCoordinate) = mobjRepDataCoords.CoordInnerCoordinateList(coord)
                If innerCoords.Count > 0 Then

                    formula = "=SUBTOTAL(9, " & ColLet & CStr(coord.StartRow + 1) & ":" & ColLet & extendRowsRefTo & ")"
                    mobjRepSheet.Cells(coord.StartRow, c).Formula = formula
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Works on the block of rows ending at extendRowsRefTo, the last inserted row. Each measure
    ''' column with a header formula gets an outline border around the block, and then the block's
    ''' entire rows are sorted by the report ID column.
    ''' </summary>
    Private Sub FixBordersAndResortData(coord As RowGroupCoordinate, extendRowsRefTo As String)
        ' give the inserted rows the borders of the rows already there, then resort the group by report ID

        Dim borderLineStyle As Integer
        Dim borderDefaultLineStyle As Integer
        ' Starts at the last inserted row; the loop below moves it up.
        Dim blockStartRow As Long = CLng(extendRowsRefTo)
        Dim sortCol As Long
        Dim outLevel As Long
        Dim rowAbove As Long = extendRowsRefTo - 1
        Dim rngSort As Object
        Dim rngFrom As Object
        Dim formula As String

        outLevel = mobjRepSheet.Rows(extendRowsRefTo).OutlineLevel


        ' The walk stops at the first row above with a different outline level, so blockStartRow ends as
        ' the first row of the block holding the inserted rows. Example: the inserted rows end at
        ' 24 and rows 18 to 24 share that level while 17 does not; blockStartRow becomes 18.
        Do While mobjRepSheet.Rows(rowAbove).OutlineLevel = outLevel
            blockStartRow -= 1
            rowAbove -= 1
        Loop

        ' now we're 1 above the next header

        For h As Long = mlngFirstMeasureCol To mlngLastCol

            ' Borders and the later sort both cover blockStartRow to extendRowsRefTo, which is the old
            ' and the inserted rows of the block together.
            rngFrom = mobjRepSheet.Range(mobjRepSheet.Cells(blockStartRow, h), mobjRepSheet.Cells(extendRowsRefTo, h))
            formula = mobjRepSheet.Cells(coord.StartRow, h).Formula

            ' When any outer edge of the block already has a line, the first styled edge in the
            ' order top, bottom, right, left is copied to all four edges. Inside horizontal lines
            ' are removed, so the old and inserted rows show as one box.
            If Not String.IsNullOrEmpty(formula) AndAlso (rngFrom.Borders(xlEdgeTop).LineStyle <> xlLineStyleNone _
                Or rngFrom.Borders(xlEdgeBottom).LineStyle <> xlLineStyleNone _
                Or rngFrom.Borders(xlEdgeLeft).LineStyle <> xlLineStyleNone _
                Or rngFrom.Borders(xlEdgeRight).LineStyle <> xlLineStyleNone) Then

                If rngFrom.Borders(xlEdgeTop).LineStyle <> xlLineStyleNone Then
                    borderLineStyle = rngFrom.Borders(xlEdgeTop).LineStyle
                ElseIf rngFrom.Borders(xlEdgeBottom).LineStyle <> xlLineStyleNone Then
                    borderLineStyle = rngFrom.Borders(xlEdgeBottom).LineStyle
                ElseIf rngFrom.Borders(xlEdgeRight).LineStyle <> xlLineStyleNone Then
                    borderLineStyle = rngFrom.Borders(xlEdgeRight).LineStyle
                ElseIf rngFrom.Borders(xlEdgeLeft).LineStyle <> xlLineStyleNone Then
                    borderLineStyle = rngFrom.Borders(xlEdgeLeft).LineStyle
                End If

                rngFrom.Borders(xlInsideHorizontal).LineStyle = xlLineStyleNone
                rngFrom.Borders(xlEdgeTop).LineStyle = borderLineStyle
                rngFrom.Borders(xlEdgeBottom).LineStyle = borderLineStyle
                rngFrom.Borders(xlEdgeLeft).LineStyle = borderLineStyle
                rngFrom.Borders(xlEdgeRight).LineStyle = borderLineStyle

            ElseIf Not String.IsNullOrEmpty(formula) Then
                borderDefaultLineStyle = xlContinuous
                rngFrom.Borders(xlEdgeTop).LineStyle = borderDefaultLineStyle
                rngFrom.Borders(xlEdgeBottom).LineStyle = borderDefaultLineStyle
                rngFrom.Borders(xlEdgeLeft).LineStyle = borderDefaultLineStyle
                rngFrom.Borders(xlEdgeRight).LineStyle = borderDefaultLineStyle
            End If
        Next

        sortCol = mobjRng_ReportID.Column

        ' The sort key starts one row below the group header, in the report ID column.
        rngSort = mobjRepSheet.Range(mobjRepSheet.Cells(coord.StartRow + 1, sortCol), mobjRepSheet.Cells(extendRowsRefTo, sortCol))
        ' resort data
        mobjRepSheet.Sort.SortFields.Clear()
        ' SortOn values, ascending, normal data option
        mobjRepSheet.Sort.SortFields.Add(Key:=rngSort, SortOn:=xlSortOnValues, Order:=xlAscending, DataOption:=xlSortNormal)
        With mobjRepSheet.Sort
            .SetRange(mobjRepSheet.Range(blockStartRow & ":" & extendRowsRefTo))
            .Header = 2 ' xlNo
            .MatchCase = False
            .Orientation = xlTopToBottom
            .SortMethod = xlPinYin
            .Apply()
        End With
    End Sub
    ''' <summary>
    ''' Copies a group's rows from the staging block into the report, just below the report group's
    ''' last inner coordinate. signControlValue is written into the XLG_SC column of the copied rows
    ''' first. With newSubGroup True, the new node's own coordinate is put in front of its inner
    ''' list, so the group's header row is copied as well.
    ''' </summary>
    Private Sub InsertNewRowsIntoRepRows(repNodeGroupToInsertAt As TreeNode(Of RowGroupCoordinate), newNodeGroupToInsertFrom As TreeNode(Of RowGroupCoordinate), signControlValue As Long, newSubGroup As Boolean)
        Dim repCoord As RowGroupCoordinate
        Dim newCoord As RowGroupCoordinate
        Dim innerNewGrpCoords As List(Of RowGroupCoordinate)
        Dim innerRepCoords As List(Of RowGroupCoordinate)
        Dim insertGrpNewDataCoord0 As RowGroupCoordinate
        Dim insertGrpNewDataCoordLast As RowGroupCoordinate
        Dim repLastDataCoord As RowGroupCoordinate
        Dim signCtrlCol As Long
        Dim objParent As Object
        Dim lngLastRepRowToStoreNewData As Long
        Dim blnIsLastGroup As Boolean
        Dim parentLastChildNode As TreeNode(Of RowGroupCoordinate)

        repCoord = repNodeGroupToInsertAt.Value
        newCoord = newNodeGroupToInsertFrom.Value
        ' Column of the range named XLG_SC on the report sheet.
        signCtrlCol = mobjRepSheet.Range("XLG_SC").Column


        innerNewGrpCoords = mobjNewDataCoords.CoordInnerCoordinateList(newCoord)
        innerRepCoords = mobjRepDataCoords.CoordInnerCoordinateList(repCoord)

        If newSubGroup Then
            innerNewGrpCoords.Insert(0, newCoord)
        End If
        ' The copied span runs from the start of the list's second entry to the end of its last.
        ' innerNewGrpCoords must hold at least two entries, and innerRepCoords at least one, or
        ' Item throws.
        insertGrpNewDataCoord0 = innerNewGrpCoords.Item(1)
        insertGrpNewDataCoordLast = innerNewGrpCoords.Item(innerNewGrpCoords.Count - 1)
        repLastDataCoord = innerRepCoords.Item(innerRepCoords.Count - 1)
        For i As Long = insertGrpNewDataCoord0.StartRow To insertGrpNewDataCoordLast.EndRow
            mobjRepSheet.Cells(i, signCtrlCol).Value = signControlValue
        Next

        mobjRepSheet.Range(insertGrpNewDataCoord0.StartRow & ":" & insertGrpNewDataCoordLast.EndRow).Copy()

        mobjRepSheet.Rows(repLastDataCoord.EndRow + 1).Select()
        ' Last report row the copy will fill. For example, a report group whose last inner row is
        ' 20, receiving staging rows 40 to 44, gets rows 21 to 25, so this is 20 + 4 + 1 = 25.
        lngLastRepRowToStoreNewData = repLastDataCoord.EndRow + (insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow) + 1
        ' With rows on the clipboard, Insert on the selected row inserts the copied rows there and
        ' pushes the rows below further down.
        mobjRepSheet.Application.Selection.Insert(Shift:=xlUp)

        ' shift all report data coords below down
        mobjNewDataCoords.ShiftCoords(insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow + 1)
        mobjRepDataCoords.ShiftCoordsAfterCoord(insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow + 1, repCoord)

        ' The subtotals must be fixed before the resort, because FixBordersAndResortData walks up
        ' from the new last row using outline levels.
        FixSubtotals(repCoord, CStr(lngLastRepRowToStoreNewData))
        FixBordersAndResortData(repCoord, CStr(lngLastRepRowToStoreNewData))

        ' if we are the last child of a parent then the parent needs the formula fixed as does it's parent till we reach level 1 
        objParent = repNodeGroupToInsertAt.Parent
        If Not objParent Is Nothing Then
            blnIsLastGroup = False
            If objParent.Nodes.Count > 0 Then
                parentLastChildNode = objParent.Nodes(objParent.Nodes.Count - 1)
                If repNodeGroupToInsertAt Is parentLastChildNode Then
                    blnIsLastGroup = True
                End If

            End If
            ' The inserted rows only lie inside the ancestors' ranges when this group is its
            ' parent's last child. In that case each ancestor up to the top has its subtotals,
            ' borders and sort redone with the same end row.
            If blnIsLastGroup Then
                Do While Not objParent Is Nothing
                    FixSubtotals(objParent.Value, CStr(lngLastRepRowToStoreNewData))
                    FixBordersAndResortData(objParent.Value, CStr(lngLastRepRowToStoreNewData))
                    objParent = objParent.Parent
                Loop

            End If
        End If
        ' Keeps the stored staging rows and report end pointing at the same cells after the insert
        ' moved them down.
        mlngNewDataEndRow += (insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow + 1)
        mlngNewDataStartRow += (insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow + 1)
        mlngReportDataEndRow += (insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow + 1)

        ' by now parent group has had formulas fixed
        repCoord.EndRow += (insertGrpNewDataCoordLast.EndRow - insertGrpNewDataCoord0.StartRow + 1)

    End Sub
    ''' <summary>
    ''' For each coordinate at a grouping level, the value in that level's group-by column moves
    ''' into the first visible column, indented for the level. For example, a level 2 header reads
    ''' column marrGroupByCols(1). The leading apostrophe makes Excel store the text as text, and
    ''' the source cell is then emptied.
    ''' </summary>
    Private Sub FillInNewDataGroupingLevelDescriptions()
        Dim newNodeCoord As RowGroupCoordinate
        For Each newNodeCoord In mobjNewDataCoords.CoordinateList
            If newNodeCoord.Level <= marrGroupByCols.Length Then
                mobjRepSheet.Cells(newNodeCoord.StartRow, mlngFirstVisibleCol).Value = "'" & ExcelReportRenderer.GetGroupingDescIndented(CStr(mobjRepSheet.Cells(newNodeCoord.StartRow, marrGroupByCols(newNodeCoord.Level - 1)).Value), newNodeCoord.Level)
                mobjRepSheet.Cells(newNodeCoord.StartRow, marrGroupByCols(newNodeCoord.Level - 1)).Value = ""
            End If
        Next

    End Sub

    ''' <summary>
    ''' The header text of a group, as placed by FillInNewDataGroupingLevelDescriptions for new
    ''' data.
    ''' </summary>
    Private Function GetGroupingDesc(coord As RowGroupCoordinate) As String

        Return (mobjRepSheet.Cells(coord.StartRow, mlngFirstVisibleCol)).Value

    End Function
    ''' <summary>
    ''' Gives each node a path ID by joining the header texts from the top node down with "|". For
    ''' example, headers A and B give the child the ID "A|B". Report and new trees are built the
    ''' same way, so equal IDs mean the same group path.
    ''' </summary>
    Private Sub SetTreeNodeIDs(nod As TreeNode(Of RowGroupCoordinate), textPrefix As String)
        Dim subGrp As String
        Dim subNode As TreeNode(Of RowGroupCoordinate)

        subGrp = GetGroupingDesc(nod.Value)

        nod.ID = textPrefix & subGrp

        For Each subNode In nod.Nodes
            SetTreeNodeIDs(subNode, nod.ID & "|")
        Next

    End Sub

    ''' <summary>
    ''' Climbs to the ancestor that has no parent and reads its row in the XLG_SC range. Cells here
    ''' counts rows from the named range's first row, not from the sheet's first row.
    ''' </summary>
    Private Function GetSignControlValue(reportNod As TreeNode(Of RowGroupCoordinate)) As Object
        Dim lng As Long = 1L
        Dim parentNode As TreeNode(Of RowGroupCoordinate)

        parentNode = reportNod
        Do Until parentNode.Parent Is Nothing
            parentNode = parentNode.Parent
        Loop
        lng = mobjRepSheet.Range("XLG_SC").Cells(parentNode.Value.StartRow, 1).Value
        Return lng
    End Function
    ''' <summary>
    ''' Matches the staging groups against the report groups by path ID, then copies rows into the
    ''' report. Matched groups receive their new data rows; groups found only in the new data are
    ''' inserted as whole subgroups under their parent's report group. Finally the staging rows are
    ''' deleted.
    ''' </summary>
    Private Sub InsertDataRowsForExisting1stLevelGroups(Optional deleteNewGroups As Boolean = False)
        Dim match As NewAndExistingNodeMatch
        Dim searchDone As Boolean = False
        Dim lstMatchsNewReportNodes As New List(Of NewAndExistingNodeMatch)
        Dim lstNewInnerGroupsToInsert As New List(Of TreeNode(Of RowGroupCoordinate))

        Dim oAncestorNode As TreeNode(Of RowGroupCoordinate)
        Dim boolFoundInReport As Boolean
        Dim oupperRepNode As TreeNode(Of RowGroupCoordinate)


        ' Must run before SetTreeNodeIDs, which reads the descriptions written here into the
        ' first visible column.
        FillInNewDataGroupingLevelDescriptions()

        Dim repTree As Tree(Of RowGroupCoordinate) = mobjRepDataCoords.DataCoordinateTree
        Dim newTree As Tree(Of RowGroupCoordinate) = mobjNewDataCoords.DataCoordinateTree

        ' IDs are assigned from each top-level node down, on both trees, before the flattened node
        ' lists are compared.
        For Each g As TreeNode(Of RowGroupCoordinate) In repTree.Nodes
            SetTreeNodeIDs(g, "")
        Next

        For Each g As TreeNode(Of RowGroupCoordinate) In newTree.Nodes
            SetTreeNodeIDs(g, "")
        Next

        Dim repNodes As List(Of TreeNode(Of RowGroupCoordinate)) = repTree.NodesToList()
        Dim newNodes As List(Of TreeNode(Of RowGroupCoordinate)) = newTree.NodesToList()

        For Each newNod As TreeNode(Of RowGroupCoordinate) In newNodes
            boolFoundInReport = False
            ' main group has no df value then it is being grouped
            If newNod.NodeLevel = 1 And marrGroupByCols.Length > 1 Then

            Else
                ' Every report node with an equal ID is recorded, so a duplicated path gives more
                ' than one match.
                For Each reportNod As TreeNode(Of RowGroupCoordinate) In repNodes
                    If newNod.ID = reportNod.ID Then
                        match = New NewAndExistingNodeMatch
                        match.NewNode = newNod
                        match.ReportNode = reportNod
                        lstMatchsNewReportNodes.Add(match)
                        boolFoundInReport = True
                    End If
                Next

                If (boolFoundInReport = False) Then
                    ' if there are 3 levels 
                    If (marrGroupByCols.Length = 3 And newNod.NodeLevel > 1 And newNod.NodeLevel <= marrGroupByCols.Length) _
                        Or (marrGroupByCols.Length = 2 And newNod.NodeLevel > 1 And newNod.NodeLevel <= marrGroupByCols.Length) Then

                        Dim blnAdd As Boolean = True
                        ' The node is skipped when one of its ancestors is already listed, because
                        ' inserting that ancestor as a subgroup already carries this node's rows.
                        For Each v In lstNewInnerGroupsToInsert
                            oAncestorNode = newNod.Parent
                            Do Until oAncestorNode Is Nothing
                                If oAncestorNode Is v Then blnAdd = False
                                'i.e. is the oAncestorNode or any of its parents the root
                                oAncestorNode = oAncestorNode.Parent
                            Loop

                        Next
                        If blnAdd Then lstNewInnerGroupsToInsert.Add(newNod)
                    End If
                End If
            End If

        Next
        ' Insert data rows for existing 1st level groups
        While searchDone = False
            Dim foundNode As Boolean = False
            Dim matchNewReportNodes As NewAndExistingNodeMatch = New NewAndExistingNodeMatch

            searchDone = True

            For Each match1 As NewAndExistingNodeMatch In lstMatchsNewReportNodes

                For Each match2 As NewAndExistingNodeMatch In lstMatchsNewReportNodes
                    'skipping top node as no rows made here
                    If match2.ReportNode.NodeLevel > match1.ReportNode.NodeLevel Then
                        If match2.ReportNode.Parent Is match1.ReportNode Then
                            foundNode = True
                            matchNewReportNodes = match1
                            searchDone = False
                            Exit For
                        End If
                    End If
                Next
                If foundNode = True Then
                    Exit For
                End If
            Next
            If foundNode = True Then
                lstMatchsNewReportNodes.Remove(matchNewReportNodes)
            End If

        End While

        For Each m As NewAndExistingNodeMatch In lstMatchsNewReportNodes
            mRefreshResult = RefreshDataHandler.RefreshResultTypes.DataChanged
            InsertNewRowsIntoRepRows(m.ReportNode, m.NewNode, GetSignControlValue(m.ReportNode), False)
        Next

        For Each n As TreeNode(Of RowGroupCoordinate) In lstNewInnerGroupsToInsert
            oupperRepNode = Nothing
            ' Finds the report node whose ID equals the new subgroup's parent ID; if several are
            ' equal, the last one wins.
            For Each u As TreeNode(Of RowGroupCoordinate) In repNodes
                If u.ID = n.Parent.ID Then
                    oupperRepNode = u
                End If
            Next
            mRefreshResult = RefreshDataHandler.RefreshResultTypes.DataChanged
            InsertNewRowsIntoRepRows(oupperRepNode, n, GetSignControlValue(oupperRepNode), True)
        Next


        ' remove the new data rows below the report now that they have been inserted into the groups
        mobjRepSheet.Range(mlngNewDataStartRow & ":" & mlngNewDataEndRow).EntireRow.Delete()
    End Sub
    ''' <summary>
    ''' Reads the named ranges of the report sheet into the shared fields and rebuilds the report
    ''' coordinates. It is called again before each deletion in RemoveDeletedData, because deleting
    ''' a row changes the used rows.
    ''' </summary>
    Private Sub GetWSInfo()
        Dim col As Long
        Dim lastUsedRowID As Long
        Dim sourceID As Object
        Dim sourceMainGroupByCol As Object
        Dim sourceFilterCol As Object
        Dim ws As Object

        mlstGroupByCols = New List(Of Long)
        ' there can only be a max of 20 main or inner groups as this is the Excel limit of the number of sub totals you can have
        Try
            ' A missing name throws inside Names, which ends the loop in the Catch. So the list
            ' holds the consecutively numbered names from 1. For example, with only GROUPBY1 and
            ' GROUPBY2 defined it holds two columns.
            For i As Integer = 1 To 20
                Dim range As Object = mobjRepSheet.Names(String.Format("XLGENIE_GROUPBY{0}", i)).RefersToRange
                mlstGroupByCols.Add(range.Column)
            Next
        Catch ex As Exception

        End Try


        ' first fill in the source workbook worksheet obj
        sourceID = mobjRepSheet.Names("XLGENIE_SOURCE_ID_COL").RefersToRange
        ws = sourceID.Worksheet
        mobjSourceSheet = ws
        lastUsedRowID = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(ws)
        col = sourceID.Column
        ' Source ranges start at row 2 and run to the last used row of the source sheet.
        mobjRng_SourceID = ws.Range(GetXLCol(col) & "2:" & GetXLCol(col) & lastUsedRowID)

        sourceMainGroupByCol = mobjRepSheet.Names("XLGENIE_SOURCE_MAINGROUPBY_COL").RefersToRange
        col = sourceMainGroupByCol.Column
        mobjRng_SourceMainGroupBy = ws.Range(GetXLCol(col) & "2:" & GetXLCol(col) & lastUsedRowID)

        ' **** Added for filtering *****

        Try
            ' The filter column is optional. When its name exists, mobjSourceSheet becomes the
            ' filter column's sheet.
            sourceFilterCol = mobjRepSheet.Names("XLGENIE_SOURCE_FILTER_COL").RefersToRange
            ws = sourceFilterCol.Worksheet
            mobjSourceSheet = ws
            lastUsedRowID = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(ws)
            col = sourceFilterCol.Column
            mobjRng_SourceFilterColumn = ws.Range(GetXLCol(col) & "2:" & GetXLCol(col) & lastUsedRowID)


        Catch ex As Exception
        Finally

        End Try

        ' ***************************

        ' Rep sheet
        sourceID = mobjRepSheet.Names("XLGENIE_HIDDENID").RefersToRange
        lastUsedRowID = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjRepSheet)
        col = sourceID.Column
        mobjRng_DataStartRow = mobjRepSheet.Names("XLGENIE_DATASTART_ROW").RefersToRange
        ' The report ID range runs from the data start row to the last used row of the report
        ' sheet.
        mobjRng_ReportID = mobjRepSheet.Range(GetXLCol(col) & mobjRng_DataStartRow.Row & ":" & GetXLCol(col) & lastUsedRowID)


        mlngReportDataStartRow = mobjRng_DataStartRow.Row


        ' Add 1 as we will insert rows below the end row of the data
        mlngReportDataEndRow = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjRepSheet) + 1

        marrGroupByCols = mlstGroupByCols.ToArray

        mlngFirstVisibleCol = mobjRepSheet.Names("XLGENIE_FIRST_VISIBLE_COL").RefersToRange.Column
        mlngFirstMeasureCol = mobjRepSheet.Names("XLGENIE_FIRST_MEASURE_COL").RefersToRange.Column

        ' The last used column, wherever the used range starts.
        mlngLastCol = mobjRepSheet.UsedRange.Column + mobjRepSheet.UsedRange.Columns.Count - 1


        mobjRepDataCoords = New RowGroupCoordinates(mobjRepSheet, mlngReportDataStartRow, False, marrGroupByCols.Length)
        mobjRepDataCoords.RefreshCoordinates(mlngReportDataEndRow)

    End Sub
    ' ******** Added New Private Function for Filtering  ********
    Private Function ApplyAnyCustomFiltering(ByVal lstIDs As List(Of String), ByVal strCustomFilterColumnNamedRange As String, _
                                             ByVal lstCustomFilterColumnValuesToFilter As List(Of String)) As List(Of String)

        Dim arrCustFilterColValues As Object
        Dim arrSourceIDs As Object
        Dim i As Long
        Dim sCol As Long
        Dim sourceIDCol As Long
        Dim strCustFiltColVal As String
        Dim lngLastRowCustFilterCol As Long
        Dim AppliedCustomFiltering As New List(Of String)
        Dim lstCustomFilterIDsToRemove As List(Of String)
        Dim strCustFilterIDToRemove As String
        Dim strLstValueToRemove As String
        Dim ws As Object


        ' nothing to filter on - no rows are kept
        If String.IsNullOrEmpty(strCustomFilterColumnNamedRange) _
            Or lstCustomFilterColumnValuesToFilter Is Nothing Then
            Return New List(Of String)
        End If


        ws = mobjRng_SourceID.Worksheet
        lngLastRowCustFilterCol = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(ws)

        ' Fill in custom column to filter values list with actual values for our row IDs
        sCol = ws.Range(strCustomFilterColumnNamedRange).Column
        ' Range.Value gives a 1-based two-dimensional array, so index i here is sheet row i + 1,
        ' because the ranges start at row 2.
        arrCustFilterColValues = ws.Range(ws.Cells(2, sCol), ws.Cells(lngLastRowCustFilterCol, sCol)).Value
        sourceIDCol = mobjRng_SourceID.Column
        arrSourceIDs = ws.Range(ws.Cells(2, sourceIDCol), ws.Cells(lngLastRowCustFilterCol, sourceIDCol)).Value

        ' Ones to keep
        For i = LBound(arrCustFilterColValues) To UBound(arrCustFilterColValues)
            For Each strCustFiltColVal In lstCustomFilterColumnValuesToFilter
                If strCustFiltColVal = arrCustFilterColValues(i, 1) Then
                    AppliedCustomFiltering.Add(arrSourceIDs(i, 1))
                End If
            Next
        Next

        ' Ones to remove
        lstCustomFilterIDsToRemove = New List(Of String)
        ' Removals are gathered first and applied in a second loop, so lstIDs is not changed while
        ' it is being read.
        For i = 0 To lstIDs.Count - 1
            strCustFilterIDToRemove = lstIDs.Item(i)
            If AppliedCustomFiltering.Contains(strCustFilterIDToRemove) = False Then
                lstCustomFilterIDsToRemove.Add(strCustFilterIDToRemove)
            End If
        Next

        For Each strLstValueToRemove In lstCustomFilterIDsToRemove
            lstIDs.Remove(strLstValueToRemove)
        Next

        Return lstIDs

    End Function
    ' ******* End of added Private Function for Filtering ********

    Private Function GetAllReportingTreeUnits(ByVal startingFromUnit As ReportTreeEntity) As List(Of ReportTreeEntity)
        Dim lstOfUnits As New List(Of ReportTreeEntity)

        If Not startingFromUnit.Children Is Nothing Then
            For Each v As IEntityObject In startingFromUnit.Children
                lstOfUnits.Add(v)
                'recursive call
                lstOfUnits.AddRange(Me.GetAllReportingTreeUnits(v))
            Next
        End If

        Return lstOfUnits
    End Function
    Public ReadOnly Property HasDeletedData As Boolean
        Get
            Return mlstDeletedIDS.Count > 0
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The ranges are re-read for each ID, because each deletion moves the rows below it up. The
    ''' scan starts at the second element, and only the first row with the ID is deleted. For
    ''' example, a range starting at row 8 with a match at element 3 deletes sheet row 10.
    ''' </summary>
    Public Sub RemoveDeletedData()
        Dim lngRR As Long
        Dim arrReport As Object

        For Each strID As String In mlstDeletedIDS
            GetWSInfo()
            arrReport = mobjRng_ReportID.Value
            For lngRR = LBound(arrReport) + 1 To UBound(arrReport)
                If Not arrReport(lngRR, 1) Is Nothing Then
                    If Not CStr(arrReport(lngRR, 1)) = "" Then
                        If CStr(arrReport(lngRR, 1)) = strID Then
                            mobjRepSheet.Rows(mobjRng_ReportID.Row + lngRR - 1).Delete()
                            Exit For
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The deleted IDs are worked out here, once, so HasDeletedData and RemoveDeletedData reflect
    ''' the sheet as it was when the handler was made.
    ''' </summary>
    Public Sub New(worksheet As Object)
        Me.mobjRepSheet = worksheet
        Me.mlngOrigCalcMethod = Me.mobjRepSheet.Application.Calculation
        mblnSubtotalAtBottom = False
        If IsValidGenieWorksheet(mobjRepSheet) Then
            ' we are in a Genie sheet
            ' get all source ID's that have been deleted
            GetDeletedIDs()
        End If
    End Sub

    ''' <summary>
    ''' The report sheet is selected first, because the row Select calls in GetNewData and
    ''' InsertNewRowsIntoRepRows act on the active sheet. The earlier active sheet is reselected in
    ''' Finally.
    ''' </summary>
    Public Sub RefreshData()
        Dim objActiveSheetDuringCalc As Object
        Dim resCols As ColumnSet

        objActiveSheetDuringCalc = mobjRepSheet.Parent.ActiveSheet
        Try
            mobjRepSheet.Select()
            mRefreshResult = RefreshDataHandler.RefreshResultTypes.DataUnchanged
            If Not IsValidGenieWorksheet(mobjRepSheet) Then
                Exit Sub
            End If

            GetWSInfo()

            If GetNewData() Then
                ' Coordinates for the staging block are built only when GetNewData has written
                ' rows and set mlngNewDataStartRow.
                mobjNewDataCoords = New RowGroupCoordinates(mobjRepSheet, mlngNewDataStartRow, False, marrGroupByCols.Length)
                mobjNewDataCoords.RefreshCoordinates()
                ' Calculation stays manual while rows are inserted. Finally recalculates the sheet
                ' once and restores the mode captured in the constructor.
                mobjRepSheet.Application.Calculation = xlCalculationManual

                InsertDataRowsForExisting1stLevelGroups()
            End If
            ' make report column set so mem 1 updates with review cols
            resCols = New ColumnSet(mobjRepSheet.Parent, CStr(mobjSourceSheet.Name))
            SetUpGlobalNamedRangeReportVariables(mobjRepSheet.Parent, resCols, mobjSourceSheet)

        Catch ex As Exception
            Throw ex
        Finally
            If mobjRepSheet Is Nothing Then

            Else
                mobjRepSheet.Calculate()
                mobjRepSheet.Application.Calculation = Me.mlngOrigCalcMethod
            End If

            objActiveSheetDuringCalc.Select()

        End Try

    End Sub
    ''' <summary>
    ''' For each report ID after the first element, searches the whole source ID array. Empty and
    ''' Nothing report IDs are never added. Returns True whatever it finds.
    ''' </summary>
    Private Function GetDeletedIDs() As Object
        Dim arrReport As Object
        Dim arrSource As Object
        Dim isInSource As Boolean

        isInSource = False

        GetWSInfo()
        arrReport = mobjRng_ReportID.Value
        arrSource = mobjRng_SourceID.Value
        Dim lngRR As Long

        For lngRR = LBound(arrReport) + 1 To UBound(arrReport)
            ' only look for a report row in source data
            isInSource = False
            For lngSR As Long = LBound(arrSource) To UBound(arrSource)
                If arrReport(lngRR, 1) Is Nothing Then
                Else
                    If Not CStr(arrReport(lngRR, 1)) = "" Then
                        If CStr(arrReport(lngRR, 1)) = CStr(arrSource(lngSR, 1)) Then
                            isInSource = True
                            Exit For
                        End If
                    End If
                End If
            Next
            If Not isInSource Then
                If arrReport(lngRR, 1) Is Nothing Then
                Else
                    If Not CStr(arrReport(lngRR, 1)) = "" Then
                        mlstDeletedIDS.Add(arrReport(lngRR, 1))
                    End If
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds the staging block and returns True, or returns False with nothing written when no ID
    ''' qualifies. An ID qualifies when it is absent from the report, passes the optional value
    ''' filter, and has a main group among the report's groups. When the reporting tree unit is
    ''' found, the ID must also be one of that unit's matched source rows.
    ''' </summary>
    Private Function GetNewData() As Object
        Dim arrReport As Object
        Dim arrSource As Object
        Dim arrSrcMainGroup As Object
        Dim arrSrcFilterCol As Object = Nothing
        Dim lngSR As Long
        Dim lngRR As Long
        Dim lngTemplateRow As Long
        Dim lngLastRawDataRow As Long
        Dim lngLastRowID As Long
        Dim isInReport As Boolean = False
        Dim blnFilterByColumn As Boolean = False
        Dim blnCustomFltrOK As Boolean
        Dim strFilterValues As String = ""
        Dim lstFilterValues As New List(Of String)
        Dim lstIDs As New List(Of String)
        Dim reportMatches As List(Of String)
        Dim lngFirstNewDataRow As Long
        Dim lngNextNewDataRow As Long
        Dim sub1 As CustomExcelSubtotaller
        Dim lstMeasureCols As List(Of Long)
        Dim lngLng As Long
        Dim lngSrcCol As Long
        Dim repFileName As String
        Dim objTreeInfo As ReportTreeInfo
        Dim objFilterInfo As ReportSheetInfo
        Dim pTreeRoot As ReportTreeEntity
        Dim pRU As ReportTreeEntity
        Dim reportUnitId As String
        Dim aUnit As ReportTreeEntity


        ' the new source rows are read with automatic calculation
        mobjRepSheet.Application.Calculation = xlCalculationAutomatic

        lngTemplateRow = mobjRepSheet.Names("XLGENIE_DATAROW_TEMPLATE_ROW").RefersToRange.Row

        objFilterInfo = New ReportSheetInfo(mobjRepSheet)

        ' -- Get Filters from XLGenie_Source_Filter_Vals
        Try
            ' The name's value is read as a string. Its first two characters and its last are
            ' dropped, and the rest is split on "<->". For example, ="A<->B" gives the filter
            ' values A and B. A missing name throws, which turns the filter off.
            strFilterValues = mobjRepSheet.Names("XLGENIE_SOURCE_FILTER_VALS").Value
            strFilterValues = Mid(strFilterValues, 3)
            strFilterValues = Left(strFilterValues, Len(strFilterValues) - 1)
            Dim FilterRows() As String
            FilterRows = Split(strFilterValues, "<->")

            For lngLng = 0 To FilterRows.Length - 1
                lstFilterValues.Add(FilterRows(lngLng))
            Next lngLng
            blnFilterByColumn = lstFilterValues.Count > 0
        Catch
            blnFilterByColumn = False
        End Try

        arrReport = mobjRng_ReportID.Value
        arrSource = mobjRng_SourceID.Value

        arrSrcMainGroup = mobjRng_SourceMainGroupBy.Value

        If blnFilterByColumn Then
            arrSrcFilterCol = mobjRng_SourceFilterColumn.Value
        End If

        For lngSR = LBound(arrSource) To UBound(arrSource)
            isInReport = False
            blnCustomFltrOK = True

            For lngRR = LBound(arrReport) To UBound(arrReport)
                If CStr(arrReport(lngRR, 1)) = CStr(arrSource(lngSR, 1)) Then
                    isInReport = True
                    Exit For
                End If
            Next
            If blnFilterByColumn Then
                blnCustomFltrOK = False

                ' the custom filter value must match one in our list of filters
                For Each strLstValue As String In lstFilterValues
                    If arrSrcFilterCol(lngSR, 1) = strLstValue Then
                        blnCustomFltrOK = True
                        Exit For
                    End If
                Next
            End If


            If blnCustomFltrOK Then
                ' the main group must be one of the report's groups
                blnCustomFltrOK = False
                ' The main group comparison ignores case; a row with an empty main group cell
                ' never passes.
                For Each strFilterGrp As String In objFilterInfo.Groups
                    If arrSrcMainGroup(lngSR, 1) IsNot Nothing Then
                        If strFilterGrp.ToUpper = arrSrcMainGroup(lngSR, 1).ToString.ToUpper Then
                            blnCustomFltrOK = True
                            Exit For
                        End If
                    End If
                Next

            End If

            ' only rows that are not in the report yet
            If Not isInReport And blnCustomFltrOK Then
                lstIDs.Add(arrSource(lngSR, 1))
            End If

        Next

        ' Any failure while reading the reporting tree leaves lstIDs as filtered so far.
        Try

            ' read the report tree to get the IDs of the unit's matching rows
            reportMatches = New List(Of String)
            objTreeInfo = New ReportTreeInfo(mobjRepSheet.Parent)
            lngSrcCol = mobjRepSheet.Parent.Worksheets(1).Range(objTreeInfo.ColumnToApplyMatchRuleTo).Column

            lngLastRawDataRow = mobjRepSheet.Parent.Worksheets(1).Range("RawData").Rows.Count
            repFileName = NamedRangeToString(mobjRepSheet.Names("XLGENIE_REPTREE_FILENAME").Value)
            repFileName = WrapPath(GetReportingTreesPath) & repFileName

            reportUnitId = NamedRangeToString(mobjRepSheet.Names("XLGENIE_REPTREE_UNIT_ID").Value)

            pTreeRoot = New ReportTreeEntity(repFileName)
            pRU = Nothing
            ' The unit is looked up by ID among all descendants of the tree's root; if several are
            ' equal, the last one wins.
            For Each aUnit In GetAllReportingTreeUnits(pTreeRoot)
                If aUnit.ID = reportUnitId Then
                    pRU = aUnit
                End If
            Next

            If Not pRU Is Nothing Then

                Dim aReturnCols As New List(Of Integer)

                Dim strSourceIDRangeName As String
                strSourceIDRangeName = mobjRepSheet.Names("XLGENIE_SOURCE_ID_COL").RefersToRange.Name.Name
                If Not String.IsNullOrEmpty(strSourceIDRangeName) Then
                    ' A sheet prefix is cut off the name, so "Sheet1!SrcID" becomes "SrcID". That
                    ' lets it be looked up on the first worksheet.
                    If strSourceIDRangeName.IndexOf("!") > 0 Then
                        strSourceIDRangeName = Split(strSourceIDRangeName, "!")(1)
                    End If
                End If
                aReturnCols.Add(mobjRepSheet.Parent.Worksheets(1).Range(strSourceIDRangeName).Column)

                Dim matches As List(Of String())
                matches = New List(Of String())
                Dim matchedIDs As New List(Of String)

                ' for BI the source is the 1st worksheet of the workbook
                reportMatches = MatchFinder.FindWorksheetMatches(mobjRepSheet.Parent.Worksheets(1), lngSrcCol, 2, lngLastRawDataRow, pRU, aReturnCols.ToArray, matches, False, objTreeInfo)
                ' aReturnCols holds a single column, so the first element of each match is the
                ' row's source ID.
                For Each v As String() In matches
                    matchedIDs.Add(v(0))
                Next
                ' Apply custom filtering
                lstIDs = ApplyAnyCustomFiltering(lstIDs, strSourceIDRangeName, matchedIDs)

            End If
        Catch
        End Try


        ' the new rows go below the last used row + 2
        lngNextNewDataRow = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjRepSheet) + 2
        lngFirstNewDataRow = lngNextNewDataRow

        Dim lngIdCol As Long

        lngIdCol = mobjRepSheet.Names("XLGENIE_ID_COL").RefersToRange.Column

        If lstIDs.Count = 0 Then
            Return False
        End If

        For Each srcID As String In lstIDs

            ' copy the template row and paste it into the next new row
            mobjRepSheet.Rows(lngTemplateRow).Select()
            mobjRepSheet.Rows(lngTemplateRow).Copy()

            mobjRepSheet.Rows(lngNextNewDataRow).Select()
            mobjRepSheet.Paste()
            mobjRepSheet.Rows(lngNextNewDataRow).RowHeight = "12.5"

            mobjRepSheet.Cells(lngNextNewDataRow, 1).Value = "'" & srcID
            mobjRepSheet.Cells(lngNextNewDataRow, lngIdCol).Value = "'" & srcID

            lngNextNewDataRow = lngNextNewDataRow + 1
        Next

        ' sort the new rows by each group by column, innermost first, so that the stable sorts
        ' leave the outermost column as the main key
        For Each lngGrpByCol As Long In Enumerable.Reverse(mlstGroupByCols)
            mobjRepSheet.Range(mobjRepSheet.Cells(lngFirstNewDataRow, 1), mobjRepSheet.Cells(lngNextNewDataRow - 1, mobjRepSheet.UsedRange.Columns.Count)).Sort(Key1:=mobjRepSheet.Range(GetXLCol(lngGrpByCol) & lngFirstNewDataRow), Order1:=xlAscending)
        Next

        ' first sub total is main group, second is inner group - if it exists
        sub1 = New CustomExcelSubtotaller

        ' Measure columns are those from the first measure column on that have a formula in the
        ' template row.
        lstMeasureCols = New List(Of Long)
        For lng1 As Long = mobjRepSheet.Names("XLGENIE_FIRST_MEASURE_COL").RefersToRange.Column To mobjRepSheet.UsedRange.Columns.Count
            If mobjRepSheet.Cells(lngTemplateRow, lng1).Formula <> "" Then
                lstMeasureCols.Add(lng1)
            End If
        Next
        ' Subtotals go above their groups (position Top), matching the header-row layout that
        ' FixSubtotals and GetGroupingDesc read.
        sub1.Subtotal(mobjRepSheet, lngFirstNewDataRow, lngNextNewDataRow - 1, mlstGroupByCols.ToArray, CustomExcelSubtotaller.SubtotalPosition.Top, lstMeasureCols.ToArray)

        lngLastRowID = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjRepSheet)
        Dim RngCurr As Object = mobjRepSheet.Range(lngFirstNewDataRow & ":" & lngLastRowID)

        Dim s As StyleInfo = New StyleInfo

        s.Font = "name:Arial;size:8"
        RenderDisplayStyle(mobjRepSheet.Parent, RngCurr, s)

        ' make groups bold
        For lngRow As Long = lngFirstNewDataRow To lngLastRowID
            ' Rows at outline level count + 1 are treated as data rows, and rows below that level
            ' as group headers. For example, with two group-by columns, data rows sit at level 3.
            If mobjRepSheet.Rows(lngRow).OutlineLevel < mlstGroupByCols.Count + 1 Then
                mobjRepSheet.Rows(lngRow).Font.Bold = True
            End If
        Next

        ' clear out the grouped by columns on the data rows
        For lngRow As Long = lngFirstNewDataRow To lngLastRowID
            For Each lngColGrpByForClear As Long In mlstGroupByCols
                ' The group-by values stay only on header rows;
                ' FillInNewDataGroupingLevelDescriptions later moves them into the first visible
                ' column.
                If mobjRepSheet.Rows(lngRow).OutlineLevel = mlstGroupByCols.Count + 1 Then
                    mobjRepSheet.Cells(lngRow, lngColGrpByForClear).ClearContents()
                End If
            Next lngColGrpByForClear
        Next lngRow
        mlngNewDataStartRow = lngFirstNewDataRow
        mlngNewDataEndRow = lngLastRowID
        Return True

    End Function
    ''' <summary>
    ''' Compares each workbook name with = and returns False when none is equal.
    ''' </summary>
    Public Function DoesWBNameExist(Name As String, TheBook As Object) As Boolean
        For Each objName As Object In TheBook.Names
            If objName.Name = Name Then
                DoesWBNameExist = True
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Removes the first "=", then the first and last characters. For example, ="abc" gives abc.
    ''' </summary>
    Public Function NamedRangeToString(NameRange As String) As String
        NameRange = Replace(NameRange, "=", "", 1, 1)
        NameRange = Mid(NameRange, 2)
        NameRange = Left(NameRange, Len(NameRange) - 1)
        NamedRangeToString = NameRange
    End Function
    ''' <summary>
    ''' Throws when the ENG_BI_REPOS_PATH name is missing. A non-empty value is given a trailing
    ''' backslash.
    ''' </summary>
    Public Function GetMetaDataPath() As String
        Dim strName As String

        If DoesWBNameExist("ENG_BI_REPOS_PATH", mobjRepSheet.Parent) Then
            strName = NamedRangeToString(mobjRepSheet.Parent.Names.Item("ENG_BI_REPOS_PATH").Value)
        Else
            Throw New System.Exception("ENG_BI_REPOS_PATH named range does not exist")
        End If

        If strName.Length > 0 Then
            strName = WrapPath(strName)
        End If

        Return strName
    End Function


    ''' <summary>
    ''' Appends a backslash unless the path already ends with one. For example, Data becomes Data\
    ''' and Data\ stays unchanged.
    ''' </summary>
    Public Function WrapPath(Path As String) As String
        WrapPath = Path & IIf(Right(Path, 1) = "\", "", "\")
    End Function
    ''' <summary>
    ''' GetReportingTreesPath builds on GetMetaDataPath, so it throws the same exception when
    ''' ENG_BI_REPOS_PATH is missing.
    ''' </summary>
    Public Function GetReportingTreesPath() As String
        Return GetMetaDataPath() & "ReportTrees\"

    End Function


End Class
