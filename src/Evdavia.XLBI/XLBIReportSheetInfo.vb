''' <summary>
''' Reads a report worksheet's named ranges to find the data start row, first visible column, up to
''' twenty group-by columns, template row and source ID column, then builds row group coordinates
''' and exposes, through Groups, the first-visible-column label of each top-level group that has
''' inner groups.
''' </summary>
Public Class ReportSheetInfo

    Public Sub New(ByVal reportWorkSheet As Object)

        Dim dataStartRange As Object = reportWorkSheet.Names("XLGENIE_DATASTART_ROW").RefersToRange
        Dim visColNum As Long = reportWorkSheet.Names("XLGENIE_FIRST_VISIBLE_COL").RefersToRange.Column

        Dim groupColNums As List(Of Long) = New List(Of Long)

        For count = 1 To 20
            'grouping go up to 20 levels
            Try
                ' A missing name throws and is swallowed, so only levels that exist are counted,
                ' and a gap does not stop later levels.
                Dim grpColRange As Object = reportWorkSheet.Names(String.Format("XLGENIE_GROUPBY{0}", count)).RefersToRange
                groupColNums.Add(grpColRange.Column)
            Catch ex As Exception
            End Try
        Next

        Dim rowGroupCoords As RowGroupCoordinates = _
             New RowGroupCoordinates(reportWorkSheet, dataStartRange.Row, False, groupColNums.Count)

        Me.mlngDataTemplateRow = _
                 reportWorkSheet.Names("XLGENIE_DATAROW_TEMPLATE_ROW").RefersToRange.ROW
        Me.mobjIDColRng = reportWorkSheet.Names("XLGENIE_SOURCE_ID_COL").RefersToRange

        rowGroupCoords.RefreshCoordinates()
        For Each rgc As RowGroupCoordinate In rowGroupCoords(1)
            ' Count is used as a condition, so zero skips groups with no inner coordinates.
            If (rowGroupCoords.CoordInnerCoordinateList(rgc).Count) Then
                ' Empty label cells are not added.
                If reportWorkSheet.Cells(rgc.StartRow, visColNum).Value IsNot Nothing Then mlstGroups.Add(reportWorkSheet.Cells(rgc.StartRow, visColNum).Value)
            End If
        Next

    End Sub

    Private mlngDataTemplateRow As Long
    Private mobjIDColRng As Object
    Private mlstGroups As New List(Of String)

    Public ReadOnly Property Groups As List(Of String)
        Get
            Return mlstGroups
        End Get
    End Property


End Class

Public Class NoDataForReportException
    Inherits Exception
    Public Sub New(ByVal message)
        MyBase.New(message)
    End Sub
End Class
