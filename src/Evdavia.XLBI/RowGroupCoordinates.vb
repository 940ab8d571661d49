' Turns the outline levels of a late-bound worksheet's rows into an ordered list of
' RowGroupCoordinate spans, and keeps that list in step as rows are inserted or appended.
' RefreshCoordinates builds the list, and every lookup, the tree builder and the shift methods
' then read or edit that one list. Level filters, group slices and a parent-child tree are all
' derived from it on demand. The subtotals-at-bottom flag decides whether a group's members follow
' or precede its header span. Per-level address batches feed range operations through a column
' placeholder token.
Imports System.Collections.Generic
Public Class RowGroupCoordinates
    ''' <summary>
    ''' Only stores settings; the coordinate list stays empty until RefreshCoordinates or AppendRow
    ''' fills it.
    ''' </summary>
    Public Sub New(ByVal sheet As Object, ByVal dataStartRow As Long, ByVal subtotalsAtBottom As Boolean, ByVal maxGroupingLevels As Integer)
        mlngDataStartRow = dataStartRow
        mobjSheet = sheet
        mblnSubtotalsAtBottom = subtotalsAtBottom
        mintMaxGroupingLevels = maxGroupingLevels
    End Sub

    Public Property DataStartRow() As Long
        Get
            DataStartRow = mlngDataStartRow
        End Get
        Set(ByVal Value As Long)
            mlngDataStartRow = Value
        End Set
    End Property

    Public Property DataEndRow() As Long
        Get
            ' The getter recomputes the end row from the sheet on every read, so a value given to
            ' the setter is overwritten at the next get.
            mlngDataEndRow = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjSheet)
            DataEndRow = mlngDataEndRow
        End Get
        Set(ByVal Value As Long)
            mlngDataEndRow = Value
        End Set
    End Property

    Public Sub RefreshCoordinates()
        ' Covers rows from DataStartRow through the row count returned by
        ' GetUsedRowsIncludingUnusedFirstRows for the sheet.
        RefreshCoordinates(modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(mobjSheet))
    End Sub

    Public Sub RefreshCoordinates(ByVal endRow As Long)
        Dim lngPrevLevel As Long
        Dim lngLevel As Long
        Dim lngCtr As Long
        Dim objCoord As RowGroupCoordinate

        lngPrevLevel = -1

        ' The list is rebuilt from scratch, so coordinates a caller kept from an earlier refresh
        ' are no longer in it.
        mlstCoords.Clear()

        With mobjSheet.Rows
            For lngCtr = Me.DataStartRow To endRow
                lngLevel = .Item(lngCtr).OutlineLevel

                If lngCtr = Me.DataStartRow Then
                    objCoord = New RowGroupCoordinate
                    objCoord.StartRow = lngCtr
                    objCoord.Level = lngLevel
                Else
                    ' A new span starts when the outline level changes, or when the level stays
                    ' the same and is within mintMaxGroupingLevels. Only rows deeper than that
                    ' limit are merged into one span. Example with limit 2 and levels 1,2,3,3,3,2
                    ' on rows 5 to 10: spans 5:5 L1, 6:6 L2, 7:9 L3, 10:10 L2.
                    If lngLevel <> lngPrevLevel Or (lngLevel = lngPrevLevel And lngLevel <= mintMaxGroupingLevels) Then
                        mlstCoords.Add(objCoord)
                        objCoord = New RowGroupCoordinate
                        objCoord.StartRow = lngCtr
                        objCoord.Level = lngLevel
                    End If
                End If

                ' Every row extends the current span, so each span's EndRow is the last row
                ' processed before the next span started.
                objCoord.EndRow = lngCtr
                lngPrevLevel = lngLevel

            Next


        End With

        ' The final span is never added inside the loop. When endRow is below DataStartRow the
        ' loop does not run, objCoord stays Nothing and the list is left empty.
        If Not objCoord Is Nothing Then
            mlstCoords.Add(objCoord)
        End If

    End Sub

    ''' <summary>
    ''' Wraps coord in a node and recursively attaches, in row order, the spans of its group slice
    ''' that sit exactly one level deeper. Deeper spans are reached through those children. coord
    ''' itself is in the slice but is skipped by the level test.
    ''' </summary>
    Private Function BuildNode(ByVal coord As RowGroupCoordinate, ByVal parent As TreeNode(Of RowGroupCoordinate), ByVal tree As Tree(Of RowGroupCoordinate)) As TreeNode(Of RowGroupCoordinate)
        Dim objNode As TreeNode(Of RowGroupCoordinate)
        Dim lstCoords As List(Of RowGroupCoordinate)
        Dim objSubCoord As RowGroupCoordinate

        objNode = New TreeNode(Of RowGroupCoordinate)(coord, parent, tree)

        lstCoords = Me.CoordInnerCoordinateList(coord)

        For Each objSubCoord In lstCoords
            If objSubCoord.Level = coord.Level + 1 Then
                objNode.Nodes.Add(BuildNode(objSubCoord, objNode, tree))
            End If

        Next

        Return objNode

    End Function

    ''' <summary>
    ''' Builds a new tree on every read, with each level-1 span as a root and its nested groups
    ''' below. It reflects the list as of the last refresh or edit.
    ''' </summary>
    Public ReadOnly Property DataCoordinateTree() As Tree(Of RowGroupCoordinate)
        Get
            Dim objDCT As Tree(Of RowGroupCoordinate)

            objDCT = New Tree(Of RowGroupCoordinate)

            Dim lngLevel As Integer
            Dim lstCoords As List(Of RowGroupCoordinate)
            Dim objCoord As RowGroupCoordinate

            lngLevel = 1
            lstCoords = LevelCoordinateList(lngLevel)

            For Each objCoord In lstCoords
                objDCT.Nodes.Add(BuildNode(objCoord, Nothing, objDCT))
            Next

            DataCoordinateTree = objDCT

        End Get
    End Property

    Public ReadOnly Property CoordinateList() As List(Of RowGroupCoordinate)
        Get
            ' Returns the internal list itself, so edits made by a caller change this object's
            ' state.
            CoordinateList = mlstCoords
        End Get
    End Property

    ''' <summary>
    ''' Default property: obj(2) returns a new list of the level-2 spans in row order; a level with
    ''' no spans gives an empty list.
    ''' </summary>
    Default Public ReadOnly Property LevelCoordinateList(ByVal level As Long) As List(Of RowGroupCoordinate)
        Get
            Dim lstOut As New List(Of RowGroupCoordinate)
            Dim objCoord As RowGroupCoordinate
            For Each objCoord In Me.CoordinateList
                If objCoord.Level = level Then
                    lstOut.Add(objCoord)
                End If
            Next

            LevelCoordinateList = lstOut
        End Get
    End Property

    ''' <summary>
    ''' Returns the slice of spans that belong to coord's group, coord included, in row order. coord
    ''' must be an element of CoordinateList.
    ''' </summary>
    Public ReadOnly Property CoordInnerCoordinateList(ByVal coord As RowGroupCoordinate) As List(Of RowGroupCoordinate)
        Get
            Dim lstIC As New List(Of RowGroupCoordinate)
            Dim objIC As RowGroupCoordinate = Nothing
            Dim lstCoords As List(Of RowGroupCoordinate)
            lstCoords = Me.CoordinateList
            Dim lngCtr As Integer

            ' Subtotals on top: the header span comes first, so scan forward until a span at the
            ' same or a shallower level. With levels 1,2,3,2,1 and coord at index 0, indices 0 to
            ' 3 are returned.
            If Not mblnSubtotalsAtBottom Then
                For lngCtr = lstCoords.IndexOf(coord) To lstCoords.Count - 1
                    'stop loop after current group slice
                    If lngCtr > lstCoords.IndexOf(coord) AndAlso lstCoords(lngCtr).Level <= coord.Level Then
                        Exit For
                    End If
                    objIC = lstCoords(lngCtr)
                    lstIC.Add(objIC)
                Next
            Else
                ' Subtotals at bottom: the header span ends the group, so scan backward from it
                ' with the same stop rule, then reverse to restore row order with coord last.
                For lngCtr = lstCoords.IndexOf(coord) To 0 Step -1
                    'stop loop after current group slice
                    If lngCtr < lstCoords.IndexOf(coord) AndAlso lstCoords(lngCtr).Level <= coord.Level Then
                        Exit For
                    End If
                    objIC = lstCoords(lngCtr)
                    lstIC.Add(objIC)
                Next
                lstIC.Reverse()
            End If


            CoordInnerCoordinateList = lstIC
        End Get
    End Property

    ''' <summary>
    ''' Returns comma-separated row-range addresses for every span at the level, such as
    ''' &lt;COL&gt;5:&lt;COL&gt;7,&lt;COL&gt;9:&lt;COL&gt;9. The column is left as a placeholder for
    ''' the caller to replace, and colToken is set to that placeholder.
    ''' </summary>
    Public Function GetLevelCoordinateColumnRangeAddressesBatchesWithCOLToken(ByVal level As Long, ByRef colToken As String) As List(Of String)
        'batch ranges together to improve performance
        Dim lstAddresses As New List(Of String)
        Dim objCoord As RowGroupCoordinate
        Dim strAddresses As String = ""
        Dim lstCoords As List(Of RowGroupCoordinate)

        lstCoords = Me.LevelCoordinateList(level)

        For Each objCoord In lstCoords
            ' A batch is closed only once it already exceeds 200 characters, so a batch can run
            ' one address past 200. An empty level yields an empty list.
            If strAddresses.Length > 200 Then
                lstAddresses.Add(strAddresses)
                strAddresses = ""
            End If

            If strAddresses <> "" Then
                strAddresses += ","
            End If

            strAddresses += "<COL>" & objCoord.StartRow & ":<COL>" & objCoord.EndRow
        Next

        If strAddresses <> "" Then
            lstAddresses.Add(strAddresses)
        End If

        colToken = "<COL>"

        GetLevelCoordinateColumnRangeAddressesBatchesWithCOLToken = lstAddresses

    End Function

    Public Function InsertRowBeforeCoord(ByVal insertBeforeCoord As RowGroupCoordinate) As RowGroupCoordinate
        Dim objNewCoord As RowGroupCoordinate
        Dim lngCtr As Long

        ' Inserts one sheet row at the span's first row, which pushes the span's rows down by one.
        Call InsertMultipleRows(mobjSheet.Rows(insertBeforeCoord.StartRow), 1)

        ' If the new row picked up an outline level, Ungroup lifts it by one level.
        If mobjSheet.Rows(insertBeforeCoord.StartRow).OutlineLevel > 1 Then
            mobjSheet.Rows(insertBeforeCoord.StartRow).Ungroup()
        End If

        objNewCoord = New RowGroupCoordinate
        objNewCoord.Level = 1
        ' StartRow is read before the shift loop, so the new span takes the old start row while
        ' the existing span moves below it.
        objNewCoord.StartRow = insertBeforeCoord.StartRow
        objNewCoord.EndRow = objNewCoord.StartRow

        Dim lngInsertIndex As Long
        lngInsertIndex = mlstCoords.IndexOf(insertBeforeCoord)

        'shift rows down
        For lngCtr = lngInsertIndex To mlstCoords.Count - 1
            ' insertBeforeCoord and every later span move down one row to match the sheet.
            ' Example: a span at 10:12 becomes 11:13 and the new span is 10:10.
            mlstCoords(lngCtr).StartRow += 1
            mlstCoords(lngCtr).EndRow += 1
        Next

        ' Inserting after the shift leaves the new span unshifted and keeps the list in row order.
        mlstCoords.Insert(lngInsertIndex, objNewCoord)

        InsertRowBeforeCoord = objNewCoord

    End Function

    ''' <summary>
    ''' Moves every span by shiftBy rows, with a negative value moving them upward; the sheet itself
    ''' is not touched.
    ''' </summary>
    Public Sub ShiftCoords(ByVal shiftBy As Long)
        Dim objCoord As RowGroupCoordinate
        For Each objCoord In mlstCoords
            objCoord.StartRow += shiftBy
            objCoord.EndRow += shiftBy
        Next
    End Sub

    Public Sub ShiftCoordsAfterCoord(ByVal shiftBy As Long, ByVal afterCoord As RowGroupCoordinate)
        ' If afterCoord is not in the list, IndexOf gives -1 and the loop starts at index 0,
        ' shifting every span.
        Dim lngStartIndex As Long = mlstCoords.IndexOf(afterCoord)
        Dim lngCtr As Long
        Dim objCoord As RowGroupCoordinate
        For lngCtr = lngStartIndex + 1 To mlstCoords.Count - 1
            objCoord = mlstCoords(lngCtr)
            objCoord.StartRow += shiftBy
            objCoord.EndRow += shiftBy
        Next
    End Sub


    ''' <summary>
    ''' Adds a single-row level-1 span right after the last span's EndRow, or at DataStartRow when
    ''' the list is empty. Only the list changes, not the sheet. Example: a last span ending at 20
    ''' gives 21:21.
    ''' </summary>
    Public Function AppendRow() As RowGroupCoordinate
        Dim objRGC As RowGroupCoordinate
        objRGC = New RowGroupCoordinate()
        If Me.CoordinateList.Count > 0 Then
            objRGC.Level = 1
            objRGC.StartRow = Me.CoordinateList(Me.CoordinateList.Count - 1).EndRow + 1
            objRGC.EndRow = objRGC.StartRow
        Else
            objRGC.Level = 1
            objRGC.StartRow = Me.DataStartRow

            objRGC.EndRow = objRGC.StartRow
        End If

        mlstCoords.Add(objRGC)

        Return objRGC

    End Function


    Private mobjSheet As Object
    Private mlngDataStartRow As Long
    Private mlngDataEndRow As Long
    Private mlstCoords As New List(Of RowGroupCoordinate)
    ''' <summary>
    ''' Chooses the scan direction used by CoordInnerCoordinateList.
    ''' </summary>
    Private mblnSubtotalsAtBottom As Boolean
    ''' <summary>
    ''' Deepest outline level at which RefreshCoordinates gives each row its own span; consecutive
    ''' deeper rows at one level are merged.
    ''' </summary>
    Private mintMaxGroupingLevels As Short

End Class
