' Stand-in for Excel's Range object (Excel's COM object model) over a ClosedXML range. ClosedXML
' computes the formulas when a value is read.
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

    Public WriteOnly Property Formula As Object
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

    ''' <summary>Deletes the cells, moving those below up (or, with Shift -4159, those right of them left).</summary>
    Public Sub Delete(Optional Shift As Object = Nothing)
        XL.Delete(If(Shift = -4159, XLShiftDeletedCells.ShiftCellsLeft, XLShiftDeletedCells.ShiftCellsUp))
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
