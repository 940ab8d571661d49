' Stand-in for Excel's Worksheet and Outline objects (Excel's COM object model) over a ClosedXML
' worksheet.
Public Class Worksheet
    Friend ReadOnly XL As IXLWorksheet

    Friend Sub New(book As Workbook, sheet As IXLWorksheet)
        Parent = book
        XL = sheet
        Outline = New Outline(sheet.Outline)
        Sort = New Sort()
    End Sub

    Public ReadOnly Property Parent As Workbook
    Public ReadOnly Property Outline As Outline
    Public ReadOnly Property Sort As Sort

    Public ReadOnly Property Application As Application
        Get
            Return Parent.Application
        End Get
    End Property

    ''' <summary>The sheet's own names.</summary>
    Public ReadOnly Property Names As Names
        Get
            Return New Names(Parent, XL)
        End Get
    End Property

    Public Property Name As String
        Get
            Return XL.Name
        End Get
        Set(value As String)
            XL.Name = value
        End Set
    End Property

    ''' <summary>Excel's XlSheetVisibility: -1 visible, 0 hidden, 2 very hidden.</summary>
    Public Property Visible As Integer
        Get
            Return {-1, 0, 2}(XL.Visibility)
        End Get
        Set(value As Integer)
            XL.Visibility = If(value = 2, XLWorksheetVisibility.VeryHidden, If(value = 0, XLWorksheetVisibility.Hidden, XLWorksheetVisibility.Visible))
        End Set
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Parent, XL.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber))
        End Get
    End Property

    ''' <summary>Whole rows such as 3 or "3:5"; with no index, all rows, counted by row.</summary>
    Public ReadOnly Property Rows(Optional RowIndex As Object = Nothing) As Range
        Get
            If RowIndex Is Nothing Then Return New Range(Parent, Cells.XL, Global.Excel.Range.CountBy.Rows)
            Dim bounds = CStr(RowIndex).Split(":"c)
            Return New Range(Parent, XL.Range(CInt(bounds(0)), 1, CInt(bounds(bounds.Length - 1)), XLHelper.MaxColumnNumber))
        End Get
    End Property

    ''' <summary>A whole column by number, or whole columns such as "C:D".</summary>
    Public ReadOnly Property Columns(Index As Object) As Range
        Get
            Return New Range(Parent, If(TypeOf Index Is String, XL.Range(CStr(Index)), XL.Column(CInt(Index)).AsRange()))
        End Get
    End Property

    ''' <summary>The cells in use, or A1 on an empty sheet.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Return New Range(Parent, If(XL.RangeUsed(), XL.Range("A1")))
        End Get
    End Property

    ''' <summary>
    ''' Range(name or address), or Range(cell1, cell2) spanning both. A name is the sheet's own or a
    ''' workbook name on this sheet; anything else throws.
    ''' </summary>
    Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
        If Cell2 IsNot Nothing Then
            Dim a As IXLRangeAddress = Range(Cell1).XL.RangeAddress, b As IXLRangeAddress = Range(Cell2).XL.RangeAddress
            Return New Range(Parent, XL.Range(Math.Min(a.FirstAddress.RowNumber, b.FirstAddress.RowNumber),
                Math.Min(a.FirstAddress.ColumnNumber, b.FirstAddress.ColumnNumber),
                Math.Max(a.LastAddress.RowNumber, b.LastAddress.RowNumber),
                Math.Max(a.LastAddress.ColumnNumber, b.LastAddress.ColumnNumber)))
        End If
        If TypeOf Cell1 Is Range Then Return Cell1
        Dim definedName As IXLDefinedName = Nothing
        If XL.DefinedNames.TryGetValue(Cell1, definedName) OrElse Parent.XL.DefinedNames.TryGetValue(Cell1, definedName) Then
            Dim ranges = definedName.Ranges
            If ranges.Count = 1 AndAlso ranges.First().Worksheet Is XL Then Return New Range(Parent, ranges.First())
        ElseIf XLHelper.IsValidRangeAddress(CStr(Cell1)) Then
            Return New Range(Parent, XL.Range(CStr(Cell1)))
        End If
        Throw New ArgumentException("Range " & Cell1 & " is not on sheet " & XL.Name & ".")
    End Function

    ''' <summary>Makes this the workbook's active sheet.</summary>
    Public Sub [Select]()
        XL.SetTabActive()
    End Sub

    ''' <summary>Pastes what Range.Copy put on the clipboard at the selection.</summary>
    Public Sub Paste()
        Application.Copied.PasteTo(Application.Selection)
    End Sub

    Public Sub Calculate()
        XL.RecalculateAllFormulas()
    End Sub
End Class

Public Class Outline
    Private ReadOnly mOutline As IXLOutline

    Friend Sub New(outline As IXLOutline)
        mOutline = outline
    End Sub

    ''' <summary>ClosedXML applies no outline styles of its own, so this only keeps what is set.</summary>
    Public Property AutomaticStyles As Boolean

    ''' <summary>0 (xlAbove) puts a group's summary row above it, 1 (xlBelow) below.</summary>
    Public Property SummaryRow As Integer
        Get
            Return If(mOutline.SummaryVLocation = XLOutlineSummaryVLocation.Top, 0, 1)
        End Get
        Set(value As Integer)
            mOutline.SummaryVLocation = If(value = 0, XLOutlineSummaryVLocation.Top, XLOutlineSummaryVLocation.Bottom)
        End Set
    End Property

    ''' <summary>-4131 (xlLeft) or -4152 (xlRight).</summary>
    Public Property SummaryColumn As Integer
        Get
            Return If(mOutline.SummaryHLocation = XLOutlineSummaryHLocation.Left, -4131, -4152)
        End Get
        Set(value As Integer)
            mOutline.SummaryHLocation = If(value = -4131, XLOutlineSummaryHLocation.Left, XLOutlineSummaryHLocation.Right)
        End Set
    End Property
End Class
