' Stand-in for Excel's Range object (Excel's COM object model) over a ClosedXML range. ClosedXML
' computes the formulas when a value is read. Whole rows and columns are changed as rows and
' columns of the sheet, so that outline levels, heights and styles move with them.
Public Class Range
    Friend ReadOnly XL As IXLRange
    Private ReadOnly mBook As Workbook
    ''' <summary>What Count and a single index count: cells, or the Rows or Columns of the range.</summary>
    Private ReadOnly mBy As CountBy

    Friend Enum CountBy
        Cells
        Rows
        Columns
    End Enum

    Friend Sub New(book As Workbook, rng As IXLRange, Optional by As CountBy = CountBy.Cells)
        mBook = book
        XL = rng
        mBy = by
    End Sub

    Public ReadOnly Property Worksheet As Worksheet
        Get
            Return New Worksheet(mBook, XL.Worksheet)
        End Get
    End Property

    Public ReadOnly Property EntireRow As Range
        Get
            Return New Range(mBook, XL.Worksheet.Range(Row, 1, LastRow, XLHelper.MaxColumnNumber))
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(mBook, XL)
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(mBook, XL, CountBy.Rows)
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(mBook, XL, CountBy.Columns)
        End Get
    End Property

    ''' <summary>
    ''' The cell at (RowIndex, ColumnIndex) counted from the range's first cell, also outside it; with
    ''' one index, the RowIndex-th row, column or cell.
    ''' </summary>
    Default Public ReadOnly Property Item(RowIndex As Integer, Optional ColumnIndex As Object = Nothing) As Range
        Get
            If ColumnIndex Is Nothing Then
                If mBy = CountBy.Columns Then Return New Range(mBook, XL.Column(RowIndex).AsRange())
                If mBy = CountBy.Rows Then Return New Range(mBook, XL.Row(RowIndex).AsRange())
                ColumnIndex = (RowIndex - 1) Mod XL.ColumnCount() + 1
                RowIndex = (RowIndex - 1) \ XL.ColumnCount() + 1
            End If
            Dim first = XL.RangeAddress.FirstAddress
            Return New Range(mBook, XL.Worksheet.Cell(first.RowNumber + RowIndex - 1, first.ColumnNumber + CInt(ColumnIndex) - 1).AsRange())
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return If(mBy = CountBy.Rows, XL.RowCount(), If(mBy = CountBy.Columns, XL.ColumnCount(), XL.RowCount() * XL.ColumnCount()))
        End Get
    End Property

    Public ReadOnly Property Row As Integer
        Get
            Return XL.RangeAddress.FirstAddress.RowNumber
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return XL.RangeAddress.FirstAddress.ColumnNumber
        End Get
    End Property

    Private ReadOnly Property LastRow As Integer
        Get
            Return XL.RangeAddress.LastAddress.RowNumber
        End Get
    End Property

    Private ReadOnly Property IsWholeRows As Boolean
        Get
            Return XL.RangeAddress.FirstAddress.ColumnNumber = 1 AndAlso XL.RangeAddress.LastAddress.ColumnNumber = XLHelper.MaxColumnNumber
        End Get
    End Property

    Private ReadOnly Property IsWholeColumns As Boolean
        Get
            Return XL.RangeAddress.FirstAddress.RowNumber = 1 AndAlso LastRow = XLHelper.MaxRowNumber
        End Get
    End Property

    ''' <summary>Whole rows stand for their cells up to the sheet's last column in use.</summary>
    Private ReadOnly Property InUse As IXLRange
        Get
            If Not IsWholeRows Then Return XL
            Dim lastColumn = XL.Worksheet.LastColumnUsed(XLCellsUsedOptions.All)
            Return XL.Worksheet.Range(Row, 1, LastRow, If(lastColumn Is Nothing, 1, lastColumn.ColumnNumber()))
        End Get
    End Property

    ''' <summary>The style to change: that of the rows or columns for whole ones, else of the cells.</summary>
    Friend ReadOnly Property Style As IXLStyle
        Get
            If IsWholeColumns Then Return XL.Worksheet.Columns(Column, XL.RangeAddress.LastAddress.ColumnNumber).Style
            If IsWholeRows Then Return XL.Worksheet.Rows(Row, LastRow).Style
            Return XL.Style
        End Get
    End Property

    ''' <summary>Excel counts outline levels from 1, an ungrouped row; ClosedXML from 0.</summary>
    Public ReadOnly Property OutlineLevel As Integer
        Get
            Return XL.Worksheet.Row(Row).OutlineLevel + 1
        End Get
    End Property

    Public ReadOnly Property Hidden As Boolean
        Get
            Return XL.Worksheet.Row(Row).IsHidden
        End Get
    End Property

    Public Property RowHeight As Double
        Get
            Return XL.Worksheet.Row(Row).Height
        End Get
        Set(value As Double)
            XL.Worksheet.Rows(Row, LastRow).Height = value
        End Set
    End Property

    Public Property ColumnWidth As Double
        Get
            Return XL.Worksheet.Column(Column).Width
        End Get
        Set(value As Double)
            XL.Worksheet.Columns(Column, XL.RangeAddress.LastAddress.ColumnNumber).Width = value
        End Set
    End Property

    Public Property NumberFormat As String
        Get
            Return XL.FirstCell().Style.NumberFormat.Format
        End Get
        Set(value As String)
            Style.NumberFormat.Format = value
        End Set
    End Property

    ''' <summary>-4131 left, -4108 centre, -4152 right; others are general.</summary>
    Public WriteOnly Property HorizontalAlignment As Integer
        Set(value As Integer)
            Style.Alignment.Horizontal = If(value = -4131, XLAlignmentHorizontalValues.Left, If(value = -4108, XLAlignmentHorizontalValues.Center,
                If(value = -4152, XLAlignmentHorizontalValues.Right, XLAlignmentHorizontalValues.General)))
        End Set
    End Property

    ''' <summary>-4160 top, -4108 centre, -4107 bottom.</summary>
    Public WriteOnly Property VerticalAlignment As Integer
        Set(value As Integer)
            Style.Alignment.Vertical = If(value = -4160, XLAlignmentVerticalValues.Top, If(value = -4108, XLAlignmentVerticalValues.Center, XLAlignmentVerticalValues.Bottom))
        End Set
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Style, XL.FirstCell().Style)
        End Get
    End Property

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Style)
        End Get
    End Property

    ''' <summary>Index 7 left, 8 top, 9 bottom, 10 right edge, 11 inside vertical, 12 inside horizontal.</summary>
    Public ReadOnly Property Borders(Index As Integer) As Border
        Get
            Return New Border(XL, Index)
        End Get
    End Property

    ''' <summary>The merged cells that hold the first cell, or that cell.</summary>
    Public ReadOnly Property MergeArea As Range
        Get
            Return New Range(mBook, If(XL.FirstCell().MergedRange(), XL.FirstCell().AsRange()))
        End Get
    End Property

    ''' <summary>
    ''' One cell's value (Nothing when empty), or a 1-based rows x columns array. Setting it parses text
    ''' as Excel does: "=..." is a formula, "" empties the cell, numbers and TRUE/FALSE become values, and
    ''' "'..." stays text without its apostrophe.
    ''' </summary>
    Public Property Value As Object
        Get
            If XL.RowCount() = 1 AndAlso XL.ColumnCount() = 1 Then Return ToObject(XL.FirstCell().Value)
            Dim values = Array.CreateInstance(GetType(Object), {XL.RowCount(), XL.ColumnCount()}, {1, 1})
            For r = 1 To XL.RowCount()
                For c = 1 To XL.ColumnCount()
                    values.SetValue(ToObject(XL.Cell(r, c).Value), r, c)
                Next
            Next
            Return values
        End Get
        Set(value As Object)
            For Each cell In XL.Cells()
                If TypeOf value IsNot String Then
                    cell.Value = XLCellValue.FromObject(value, Globalization.CultureInfo.CurrentCulture)
                ElseIf value.StartsWith("=") Then
                    cell.FormulaA1 = value
                Else
                    cell.Value = FromText(value)
                End If
            Next
        End Set
    End Property

    Public Property Formula As Object
        Get
            Return If(XL.FirstCell().HasFormula, "=" & XL.FirstCell().FormulaA1, Value)
        End Get
        Set(value As Object)
            Me.Value = value
        End Set
    End Property

    ''' <summary>The defined name whose range is exactly this one; a range without one throws.</summary>
    Public ReadOnly Property Name As Name
        Get
            Dim found = mBook.Names.Find(XL)
            If found Is Nothing Then Throw New InvalidOperationException("Range " & XL.RangeAddress.ToString(XLReferenceStyle.A1, True) & " has no name.")
            Return found
        End Get
    End Property

    ''' <summary>
    ''' Excel's End: from the first cell towards Direction (-4121 down, -4162 up, -4161 right, -4159
    ''' left) to the end of a filled block, or to the next filled cell, or to the sheet's edge.
    ''' </summary>
    Public Function [End](Direction As Integer) As Range
        Dim start = XL.RangeAddress.FirstAddress
        Dim vertical = Direction = -4121 OrElse Direction = -4162
        Dim stepBy = If(Direction = -4121 OrElse Direction = -4161, 1, -1)
        Dim here = If(vertical, start.RowNumber, start.ColumnNumber)
        Dim line As IXLRangeBase = If(vertical, CType(XL.Worksheet.Column(start.ColumnNumber), IXLRangeBase), XL.Worksheet.Row(start.RowNumber))
        Dim filled As New HashSet(Of Integer)(line.CellsUsed(XLCellsUsedOptions.Contents).Select(
            Function(c) If(vertical, c.Address.RowNumber, c.Address.ColumnNumber)))
        If filled.Contains(here) AndAlso filled.Contains(here + stepBy) Then
            Do While filled.Contains(here + stepBy)
                here += stepBy
            Loop
        Else
            Dim ahead = filled.Where(Function(p) (p - here) * stepBy > 0).ToList()
            here = If(ahead.Count = 0, If(stepBy < 0, 1, If(vertical, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber)),
                      If(stepBy > 0, ahead.Min(), ahead.Max()))
        End If
        Dim cell = If(vertical, XL.Worksheet.Cell(here, start.ColumnNumber), XL.Worksheet.Cell(start.RowNumber, here))
        Return New Range(mBook, cell.AsRange())
    End Function

    Public Sub [Select]()
        mBook.Application.SetSelection(Me)
    End Sub

    ''' <summary>
    ''' Deletes the cells, moving those below up (or, with Shift -4159, those right of them left);
    ''' whole rows and columns are deleted as such.
    ''' </summary>
    Public Sub Delete(Optional Shift As Object = Nothing)
        If IsWholeColumns Then
            ' ClosedXML rewrites every name when columns go and fails on one that holds no range,
            ' such as a text; those names are set aside and put back.
            Dim book = XL.Worksheet.Workbook
            Dim texts = book.Worksheets.Select(Function(s) s.DefinedNames).Concat({book.DefinedNames}).SelectMany(
                Function(names) names.Where(Function(n) n.Ranges.Count = 0).Select(Function(n) (Names:=names, n.Name, n.RefersTo))).ToList()
            texts.ForEach(Sub(t) t.Names.Delete(t.Name))
            XL.Worksheet.Columns(Column, XL.RangeAddress.LastAddress.ColumnNumber).Delete()
            texts.ForEach(Sub(t) t.Names.Add(t.Name, t.RefersTo))
        ElseIf IsWholeRows Then
            XL.Worksheet.Rows(Row, LastRow).Delete()
        Else
            XL.Delete(If(Shift = -4159, XLShiftDeletedCells.ShiftCellsLeft, XLShiftDeletedCells.ShiftCellsUp))
        End If
    End Sub

    Public Sub ClearContents()
        XL.Clear(XLClearOptions.Contents)
    End Sub

    ''' <summary>Puts the range on the clipboard for Worksheet.Paste and Insert.</summary>
    Public Sub Copy()
        mBook.Application.Copied = Me
    End Sub

    ''' <summary>
    ''' Inserts rows above the range, shifting those cells down: as many as the clipboard holds,
    ''' filled with its copy, or else as many as the range has. Shift and CopyOrigin change nothing
    ''' for whole rows.
    ''' </summary>
    Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
        Dim copied = mBook.Application.Copied
        Dim at = XL.FirstCell().Address
        Dim count = If(copied Is Nothing, XL.RowCount(), copied.XL.RowCount())
        If IsWholeRows Then XL.Worksheet.Row(at.RowNumber).InsertRowsAbove(count) Else XL.InsertRowsAbove(count)
        If copied IsNot Nothing Then copied.PasteTo(New Range(mBook, XL.Worksheet.Cell(at.RowNumber, at.ColumnNumber).AsRange()))
    End Sub

    ''' <summary>
    ''' Copies the cells to target's first cell as Excel pastes them: values, formulas with their
    ''' relative references moved, and formats; whole rows also bring their outline levels and heights.
    ''' </summary>
    Friend Sub PasteTo(target As Range)
        Dim at = target.XL.FirstCell().Address
        If IsWholeRows Then
            For i = 0 To XL.RowCount() - 1
                Dim from = XL.Worksheet.Row(Row + i), into = target.XL.Worksheet.Row(at.RowNumber + i)
                into.OutlineLevel = from.OutlineLevel
                into.Height = from.Height
            Next
        End If
        InUse.CopyTo(target.XL.Worksheet.Cell(at.RowNumber, at.ColumnNumber))
    End Sub

    ''' <summary>Raises the outline level of the rows (or of whole columns) by one.</summary>
    Public Sub Group()
        If IsWholeColumns Then XL.Worksheet.Columns(Column, XL.RangeAddress.LastAddress.ColumnNumber).Group() Else XL.Worksheet.Rows(Row, LastRow).Group()
    End Sub

    Public Sub Ungroup()
        If IsWholeColumns Then XL.Worksheet.Columns(Column, XL.RangeAddress.LastAddress.ColumnNumber).Ungroup() Else XL.Worksheet.Rows(Row, LastRow).Ungroup()
    End Sub

    ''' <summary>Sorts the rows on Key1's column, ascending unless Order1 is 2; no header row.</summary>
    Public Sub Sort(Key1 As Range, Optional Order1 As Integer = 1)
        SortRows({(Key1.Column, Order1 <> 2)}, False, False)
    End Sub

    ''' <summary>
    ''' Sorts the rows by the values in the given sheet columns, as Excel does: stable, formulas
    ''' computed first and moved with their rows, blanks last; outline levels stay with the rows.
    ''' </summary>
    Friend Sub SortRows(keys As IEnumerable(Of (Column As Integer, Ascending As Boolean)), matchCase As Boolean, header As Boolean)
        XL.Worksheet.RecalculateAllFormulas()
        Dim rows = InUse
        If header Then rows = rows.Range(2, 1, rows.RowCount(), rows.ColumnCount())
        rows.SortColumns.Clear()
        For Each key In keys
            rows.SortColumns.Add(key.Column - rows.RangeAddress.FirstAddress.ColumnNumber + 1,
                                 If(key.Ascending, XLSortOrder.Ascending, XLSortOrder.Descending), True, matchCase)
        Next
        rows.Sort()
    End Sub

    Private Shared Function FromText(text As String) As XLCellValue
        Dim number As Double, logical As Boolean
        If text = "" Then Return Blank.Value
        If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, number) Then Return number
        If Boolean.TryParse(text, logical) Then Return logical
        Return text
    End Function

    ''' <summary>Excel's value types: Nothing for empty, Double, String, Boolean, Date, and error codes as Integer.</summary>
    Private Shared Function ToObject(v As XLCellValue) As Object
        Select Case v.Type
            Case XLDataType.Blank : Return Nothing
            Case XLDataType.Boolean : Return v.GetBoolean()
            Case XLDataType.Text : Return v.GetText()
            Case XLDataType.DateTime : Return v.GetDateTime()
            Case XLDataType.Error : Return &H800A0000 + {2000, 2007, 2015, 2023, 2029, 2036, 2042}(v.GetError())
            Case Else : Return v.GetUnifiedNumber()
        End Select
    End Function
End Class
