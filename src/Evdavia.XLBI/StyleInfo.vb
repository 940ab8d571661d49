' Holds a cell's style as seven strings that serialize as XML attributes, filled either from an
' XElement's matching attributes or from a StyleInfoDetail. The StyleInfoDetail path flattens font
' and border settings into semicolon-separated key:value lists, turns the back color into a
' #RRGGBB string and stores alignments as enum names. Settings that are never supplied stay
' Nothing; the parameterless constructor leaves every property that way and lets XmlSerializer
' create instances.
Imports System.Drawing
Imports System.Xml.Linq

''' <summary>
''' This class holds style information for cells.
''' </summary>
''' <remarks></remarks>
Public Class StyleInfo

    ''' <summary>
    ''' Backing fields for the properties below; they stay Nothing until a constructor or setter
    ''' fills them.
    ''' </summary>
    Private mstrBorder As String
    Private mstrFont As String
    Private mstrBackColor As String
    Private mstrHAlign As String
    Private mstrVAlign As String
    Private mstrFormat As String
    Private mstrWidth As String

    ''' <summary>
    ''' The attribute name here matches the one ParseStyleInfo reads, so serialized output can be
    ''' read back through the XElement constructor.
    ''' </summary>
    <Xml.Serialization.XmlAttribute("border")> _
    Public Property Border() As String
        Get
            Return mstrBorder
        End Get
        Set(ByVal value As String)
            mstrBorder = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("font")> _
    Public Property Font() As String
        Get
            Return mstrFont
        End Get
        Set(ByVal value As String)
            mstrFont = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("backcolor")> _
    Public Property BackColor() As String
        Get
            Return mstrBackColor
        End Get
        Set(ByVal value As String)
            mstrBackColor = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("halign")> _
    Public Property HAlign() As String
        Get
            Return mstrHAlign
        End Get
        Set(ByVal value As String)
            mstrHAlign = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("valign")> _
    Public Property VAlign() As String
        Get
            Return mstrVAlign
        End Get
        Set(ByVal value As String)
            mstrVAlign = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("format")> _
    Public Property Format() As String
        Get
            Return mstrFormat
        End Get
        Set(ByVal value As String)
            mstrFormat = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("width")> _
    Public Property Width() As String
        Get
            Return mstrWidth
        End Get
        Set(ByVal value As String)
            mstrWidth = value
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="xelToParseStyleInfoFrom"></param>
    ''' <remarks></remarks>
    Sub New(ByVal xelToParseStyleInfoFrom As XElement)
        ' Only attributes present on the element are copied; others keep their Nothing default.
        ParseStyleInfo(xelToParseStyleInfoFrom)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="styleInfoDetailToParseInfoFrom"></param>
    ''' <remarks></remarks>
    Sub New(ByVal styleInfoDetailToParseInfoFrom As StyleInfoDetail)
        ' Format and Width are not set on this path and stay Nothing.
        ParseStyleInfoFromStyleInfoDetail(styleInfoDetailToParseInfoFrom)
    End Sub

    ''' <summary>
    ''' Parses the style info from our StyleInfoDetail object into our simplified StyleInfo object
    ''' </summary>
    Private Sub ParseStyleInfoFromStyleInfoDetail(ByVal styleInfoDetailToParseInfoFrom As StyleInfoDetail)
        ' Each list starts empty so the IIf prefix adds a semicolon only before the second and
        ' later entries.
        Dim strFont As String = "", strBorder As String = "", strBackColor As String = "", strHAlign As String = "", strVAlign As String = ""

        ' For example, FontFamily Arial and FontSize 10 build name:Arial;size:10, with entries in
        ' family, size, style order.
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.FontFamily) Then strFont &= IIf(strFont = "", "", ";") & "name:" & styleInfoDetailToParseInfoFrom.FontFamily
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.FontSize) Then strFont &= IIf(strFont = "", "", ";") & "size:" & styleInfoDetailToParseInfoFrom.FontSize
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.FontStyle) Then strFont &= IIf(strFont = "", "", ";") & "fontstyle:" & [Enum].GetName(GetType(FontStyle), styleInfoDetailToParseInfoFrom.FontStyle)
        ' When no font part was present Font is set to Nothing rather than an empty string.
        Me.Font = IIf(strFont = "", Nothing, strFont)

        ' Border entries are added in left, right, top, bottom order, each keyed by side with a
        ' weight suffix.
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.LeftBorder) Then strBorder &= IIf(strBorder = "", "", ";") & "leftweight:" & [Enum].GetName(GetType(StyleInfoDetail.Border), styleInfoDetailToParseInfoFrom.LeftBorder)
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.RightBorder) Then strBorder &= IIf(strBorder = "", "", ";") & "rightweight:" & [Enum].GetName(GetType(StyleInfoDetail.Border), styleInfoDetailToParseInfoFrom.RightBorder)
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.TopBorder) Then strBorder &= IIf(strBorder = "", "", ";") & "topweight:" & [Enum].GetName(GetType(StyleInfoDetail.Border), styleInfoDetailToParseInfoFrom.TopBorder)
        If Not String.IsNullOrEmpty(styleInfoDetailToParseInfoFrom.BottomBorder) Then strBorder &= IIf(strBorder = "", "", ";") & "bottomweight:" & [Enum].GetName(GetType(StyleInfoDetail.Border), styleInfoDetailToParseInfoFrom.BottomBorder)
        ' As with Font, an empty border list becomes Nothing.
        Me.Border = IIf(strBorder = "", Nothing, strBorder)

        ' Each channel is two hex digits, so R 255, G 8, B 0 gives #FF0800; an empty color leaves
        ' the string empty.
        If Not styleInfoDetailToParseInfoFrom.BackColor.IsEmpty Then strBackColor &= "#" & GetByteAsHexString(styleInfoDetailToParseInfoFrom.BackColor.R) & GetByteAsHexString(styleInfoDetailToParseInfoFrom.BackColor.G) & GetByteAsHexString(styleInfoDetailToParseInfoFrom.BackColor.B)
        ' Unlike Font and Border, BackColor is set to an empty string, not Nothing, when the color
        ' is empty.
        Me.BackColor = strBackColor

        ' TextHAlign is nullable; with no value HAlign gets an empty string.
        If styleInfoDetailToParseInfoFrom.TextHAlign.HasValue Then strHAlign = [Enum].GetName(GetType(StyleInfoDetail.HAlign), styleInfoDetailToParseInfoFrom.TextHAlign)
        Me.HAlign = strHAlign

        ' Same rule as HAlign: no value yields an empty string.
        If styleInfoDetailToParseInfoFrom.TextVAlign.HasValue Then strVAlign = [Enum].GetName(GetType(StyleInfoDetail.VAlign), styleInfoDetailToParseInfoFrom.TextVAlign)
        Me.VAlign = strVAlign

    End Sub

    Private Sub ParseStyleInfo(ByVal xel As XElement)

        ' Attribute returns Nothing for a missing attribute, so each one is checked before reading
        ' Value.
        If xel.Attribute("format") IsNot Nothing Then
            Format = xel.Attribute("format").Value
        End If

        If xel.Attribute("font") IsNot Nothing Then
            Font = xel.Attribute("font").Value
        End If

        If xel.Attribute("border") IsNot Nothing Then
            Border = xel.Attribute("border").Value
        End If

        If xel.Attribute("width") IsNot Nothing Then
            Width = xel.Attribute("width").Value
        End If

        If xel.Attribute("backcolor") IsNot Nothing Then
            BackColor = xel.Attribute("backcolor").Value
        End If

        If xel.Attribute("halign") IsNot Nothing Then
            HAlign = xel.Attribute("halign").Value
        End If

        If xel.Attribute("valign") IsNot Nothing Then
            VAlign = xel.Attribute("valign").Value
        End If
    End Sub

    ''' <summary>
    ''' Given a byte, this routine returns the value as two hex digits
    ''' as a string (i.e., returns nn, where nn hex digits)
    ''' </summary>
    ''' <param name="byt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetByteAsHexString(ByVal byt As Byte) As String
        ' Hex writes no leading zero, so 8 becomes 8 and is padded to 08, while 255 stays FF; this
        ' keeps every color channel two characters wide.
        Dim str As String = Hex(byt)
        If str.Length() = 1 Then
            str = "0" & str
        End If
        Return str
    End Function

End Class
