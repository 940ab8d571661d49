' Stand-in for Excel's Font, Interior and Border objects (Excel's COM object model) over the style
' of a ClosedXML range.
Public Class Font
    Private ReadOnly mStyle As IXLStyle
    ''' <summary>The first cell's style, which is read: a ClosedXML range's own style is not its cells'.</summary>
    Private ReadOnly mFirst As IXLStyle

    Friend Sub New(style As IXLStyle, first As IXLStyle)
        mStyle = style
        mFirst = first
    End Sub

    Public Property Bold As Boolean
        Get
            Return mFirst.Font.Bold
        End Get
        Set(value As Boolean)
            mStyle.Font.Bold = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return mFirst.Font.FontName
        End Get
        Set(value As String)
            mStyle.Font.FontName = value
        End Set
    End Property

    Public Property Size As Double
        Get
            Return mFirst.Font.FontSize
        End Get
        Set(value As Double)
            mStyle.Font.FontSize = value
        End Set
    End Property

    ''' <summary>"Regular", "Bold", "Italic" or "Bold Italic".</summary>
    Public WriteOnly Property FontStyle As String
        Set(value As String)
            mStyle.Font.Bold = value.IndexOf("bold", StringComparison.OrdinalIgnoreCase) >= 0
            mStyle.Font.Italic = value.IndexOf("italic", StringComparison.OrdinalIgnoreCase) >= 0
        End Set
    End Property
End Class

''' <summary>A solid fill: Color is an RGB number as Excel keeps it (red in the low byte).</summary>
Public Class Interior
    Private ReadOnly mStyle As IXLStyle

    Friend Sub New(style As IXLStyle)
        mStyle = style
    End Sub

    ''' <summary>1 (xlSolid) fills, -4142 (xlNone) empties.</summary>
    Public WriteOnly Property Pattern As Integer
        Set(value As Integer)
            mStyle.Fill.PatternType = If(value = -4142, XLFillPatternValues.None, XLFillPatternValues.Solid)
        End Set
    End Property

    Public WriteOnly Property Color As Integer
        Set(value As Integer)
            mStyle.Fill.BackgroundColor = XLColor.FromArgb(value And &HFF, (value >> 8) And &HFF, (value >> 16) And &HFF)
        End Set
    End Property

    ''' <summary>Excel's XlThemeColor: 1 dark 1, 2 light 1, 3 dark 2, 4 light 2, then the accents.</summary>
    Public WriteOnly Property ThemeColor As Integer
        Set(value As Integer)
            mStyle.Fill.BackgroundColor = XLColor.FromTheme(CType(If(value <= 4, {1, 0, 3, 2}(value - 1), value - 1), XLThemeColor))
        End Set
    End Property

    ''' <summary>Lightens (up to 1) or darkens (down to -1) a theme colour; other colours keep theirs.</summary>
    Public WriteOnly Property TintAndShade As Double
        Set(value As Double)
            mStyle.Fill.BackgroundColor = Tinted(mStyle.Fill.BackgroundColor, value)
        End Set
    End Property

    ''' <summary>-4105 (xlAutomatic) is the system's automatic colour, index 64.</summary>
    Public WriteOnly Property PatternColorIndex As Integer
        Set(value As Integer)
            mStyle.Fill.PatternColor = XLColor.FromIndex(If(value = -4105, 64, value))
        End Set
    End Property

    Public WriteOnly Property PatternTintAndShade As Double
        Set(value As Double)
            mStyle.Fill.PatternColor = Tinted(mStyle.Fill.PatternColor, value)
        End Set
    End Property

    Private Shared Function Tinted(color As XLColor, tint As Double) As XLColor
        Return If(color.ColorType = XLColorType.Theme, XLColor.FromTheme(color.ThemeColor, tint), color)
    End Function
End Class

''' <summary>One edge, or the inside lines, of a range; a line is Excel's LineStyle and Weight.</summary>
Public Class Border
    Private ReadOnly mRange As IXLRange
    Private ReadOnly mIndex As Integer

    Friend Sub New(rng As IXLRange, index As Integer)
        mRange = rng
        mIndex = index
    End Sub

    ''' <summary>
    ''' -4142 none, 1 continuous, -4115 dash, -4118 dot, -4119 double, 4 dash-dot, 5 dash-dot-dot,
    ''' 13 slanted dash-dot; Null (DBNull) when the cells of the edge differ, as in Excel.
    ''' </summary>
    Public Property LineStyle As Object
        Get
            Dim styles = Sides().Select(Function(s) ToLineStyle(GetSide(s.Cell, s.Side))).Distinct().ToList()
            Return If(styles.Count = 1, CObj(styles(0)), DBNull.Value)
        End Get
        Set(value As Object)
            For Each s In Sides()
                Dim line = GetSide(s.Cell, s.Side)
                Select Case CInt(value)
                    Case -4142 : line = XLBorderStyleValues.None
                    Case -4115 : line = XLBorderStyleValues.Dashed
                    Case -4118 : line = XLBorderStyleValues.Dotted
                    Case -4119 : line = XLBorderStyleValues.Double
                    Case 4 : line = XLBorderStyleValues.DashDot
                    Case 5 : line = XLBorderStyleValues.DashDotDot
                    Case 13 : line = XLBorderStyleValues.SlantDashDot
                    Case Else : If ToLineStyle(line) <> 1 Then line = XLBorderStyleValues.Thin
                End Select
                SetSide(s.Cell, s.Side, line)
            Next
        End Set
    End Property

    ''' <summary>A continuous line: 1 hairline, 2 thin, -4138 medium, 4 thick.</summary>
    Public WriteOnly Property Weight As Integer
        Set(value As Integer)
            Dim line = If(value = 1, XLBorderStyleValues.Hair, If(value = -4138, XLBorderStyleValues.Medium, If(value = 4, XLBorderStyleValues.Thick, XLBorderStyleValues.Thin)))
            For Each s In Sides()
                SetSide(s.Cell, s.Side, line)
            Next
        End Set
    End Property

    ''' <summary>The cell sides that make the line: inside lines are both sides of each inner border.</summary>
    Private Function Sides() As List(Of (Cell As IXLCell, Side As Integer))
        Dim rowCount = mRange.RowCount(), columnCount = mRange.ColumnCount()
        Dim found As New List(Of (Cell As IXLCell, Side As Integer))
        For Each cell In mRange.Cells()
            Dim r = cell.Address.RowNumber - mRange.RangeAddress.FirstAddress.RowNumber + 1
            Dim c = cell.Address.ColumnNumber - mRange.RangeAddress.FirstAddress.ColumnNumber + 1
            Select Case mIndex
                Case 7, 8, 9, 10
                    If {c = 1, r = 1, r = rowCount, c = columnCount}(mIndex - 7) Then found.Add((cell, mIndex))
                Case 11
                    If c > 1 Then found.Add((cell, 7))
                    If c < columnCount Then found.Add((cell, 10))
                Case 12
                    If r > 1 Then found.Add((cell, 8))
                    If r < rowCount Then found.Add((cell, 9))
            End Select
        Next
        Return found
    End Function

    Private Shared Function GetSide(cell As IXLCell, side As Integer) As XLBorderStyleValues
        Dim b = cell.Style.Border
        Return {b.LeftBorder, b.TopBorder, b.BottomBorder, b.RightBorder}(side - 7)
    End Function

    Private Shared Sub SetSide(cell As IXLCell, side As Integer, line As XLBorderStyleValues)
        Select Case side
            Case 7 : cell.Style.Border.LeftBorder = line
            Case 8 : cell.Style.Border.TopBorder = line
            Case 9 : cell.Style.Border.BottomBorder = line
            Case Else : cell.Style.Border.RightBorder = line
        End Select
    End Sub

    Private Shared Function ToLineStyle(line As XLBorderStyleValues) As Integer
        Select Case line
            Case XLBorderStyleValues.None : Return -4142
            Case XLBorderStyleValues.Dashed, XLBorderStyleValues.MediumDashed : Return -4115
            Case XLBorderStyleValues.Dotted : Return -4118
            Case XLBorderStyleValues.Double : Return -4119
            Case XLBorderStyleValues.DashDot, XLBorderStyleValues.MediumDashDot : Return 4
            Case XLBorderStyleValues.DashDotDot, XLBorderStyleValues.MediumDashDotDot : Return 5
            Case XLBorderStyleValues.SlantDashDot : Return 13
            Case Else : Return 1
        End Select
    End Function
End Class
