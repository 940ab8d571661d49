' Converts a StyleInfo's text fields into typed style values: font family, size and style, a
' System.Drawing.Color background, border weights and nullable alignments. Parsing runs whenever a
' StyleInfo is passed to the constructor or assigned through StyleInfoSimple. Each parsed value is
' written through its property setter, so every change raises the matching Set event. Font and
' Border are semicolon-separated key:value lists, BackColor is a #RRGGBB string, and only keys
' that are present overwrite earlier values. Width and TextFormat are never derived from StyleInfo
' and change only when set directly.
Imports System.Drawing.FontStyle
Imports System.Drawing

Public Class StyleInfoDetail

#Region "Constructors"

    ''' <summary>
    ''' Leaves every property at its default until StyleInfoSimple is assigned.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Events raised while parsing here reach no handler, because none can be attached before the
    ''' constructor returns.
    ''' </summary>
    Public Sub New(ByVal styleInfoSimple As StyleInfo)
        mobjStyleInfo = styleInfoSimple
        SetPropertiesFromStyleInfo()
    End Sub

#End Region

#Region "Conversion Functions"

    ''' <summary>
    ''' Reads the stored StyleInfo field by field and assigns through the public setters. Keys that
    ''' are missing or unrecognised leave the current values as they are, and nothing is cleared
    ''' first.
    ''' </summary>
    Private Sub SetPropertiesFromStyleInfo()

        'FONT
        If String.IsNullOrEmpty(mobjStyleInfo.Font) = False Then
            Dim strPropertiesColl() As String
            ' For example, "Name:Arial;Size:10;FontStyle:Bold" gives FontFamily "Arial", FontSize
            ' "10" and FontStyle Bold. Entries without a colon are skipped.
            strPropertiesColl = Split(mobjStyleInfo.Font, ";")

            For Each strProperty As String In strPropertiesColl
                If InStr(strProperty, ":") > 0 Then

                    Dim propertyKey As String
                    ' The key is trimmed and matched case-insensitively.
                    propertyKey = Trim(Split(strProperty, ":")(0))

                    Dim propertyValue As String
                    ' The value is the text between the first and second colon and is not trimmed,
                    ' so "Size: 10" stores " 10".
                    propertyValue = Split(strProperty, ":")(1)

                    Select Case propertyKey.ToUpper

                        Case "NAME"
                            Me.FontFamily = propertyValue
                        Case "SIZE"
                            Me.FontSize = propertyValue
                        Case "FONTSTYLE"

                            ' Only these three single styles are recognised; any other text, such
                            ' as "Bold Italic", leaves FontStyle unchanged.
                            Select Case propertyValue.ToUpper
                                Case "REGULAR"
                                    Me.FontStyle = FontStyle.Regular
                                Case "BOLD"
                                    Me.FontStyle = FontStyle.Bold
                                Case "ITALIC"
                                    Me.FontStyle = FontStyle.Italic
                                Case Else
                            End Select

                    End Select

                End If
            Next
        End If

        'BACKGROUND COLOR
        If String.IsNullOrEmpty(mobjStyleInfo.BackColor) = False Then
            ' After trimming, the string must be exactly '#' plus six characters, or BackColor is
            ' left unchanged.
            If Strings.Left(Trim(mobjStyleInfo.BackColor), 1) = "#" And Len(Trim(mobjStyleInfo.BackColor)) = 7 Then
                Dim strNumbers As String = Strings.Right(Trim(mobjStyleInfo.BackColor), 6)
                Dim R, G, B As String
                R = strNumbers.Chars(0) & strNumbers.Chars(1)
                G = strNumbers.Chars(2) & strNumbers.Chars(3)
                B = strNumbers.Chars(4) & strNumbers.Chars(5)
                ' Each pair is read as hex, so "#FF8000" gives R 255, G 128, B 0. A non-hex digit
                ' throws FormatException.
                Me.BackColor = Color.FromArgb(Int16.Parse(R, Globalization.NumberStyles.AllowHexSpecifier), Int16.Parse(G, Globalization.NumberStyles.AllowHexSpecifier), Int16.Parse(B, Globalization.NumberStyles.AllowHexSpecifier))
            End If
        End If

        'BORDERS
        Dim strBorderPropertyColl() As String
        ' Border is split without an empty check. An empty string yields one entry with no colon,
        ' so nothing is changed.
        strBorderPropertyColl = Split(mobjStyleInfo.Border, ";")

        For Each strProperty As String In strBorderPropertyColl
            If InStr(strProperty, ":") > 0 Then

                Dim propertyKey As String
                propertyKey = Trim(Split(strProperty, ":")(0))

                Dim propertyValue As String
                propertyValue = Split(strProperty, ":")(1)

                Select Case propertyKey.ToUpper
                    Case "TOPWEIGHT"
                        ' Border values are parsed by enum name ignoring case, so "thin" gives
                        ' Thin. An unknown name throws ArgumentException.
                        Me.TopBorder = [Enum].Parse(GetType(Border), propertyValue, True)
                    Case "BOTTOMWEIGHT"
                        Me.BottomBorder = [Enum].Parse(GetType(Border), propertyValue, True)
                    Case "LEFTWEIGHT"
                        Me.LeftBorder = [Enum].Parse(GetType(Border), propertyValue, True)
                    Case "RIGHTWEIGHT"
                        Me.RightBorder = [Enum].Parse(GetType(Border), propertyValue, True)
                    Case "TOPLINESTYLE"
                    Case "BOTTOMLINESTYLE"
                    Case "LEFTLINESTYLE"
                    Case "RIGHTLINESTYLE"
                    Case Else
                End Select

            End If
        Next

        'ALIGN
        If String.IsNullOrEmpty(mobjStyleInfo.HAlign) = False Then Me.TextHAlign = [Enum].Parse(GetType(HAlign), mobjStyleInfo.HAlign, True)
        ' Alignment text is parsed by enum name ignoring case, so "centre" gives Centre. Empty
        ' text leaves the previous value, and an unknown name throws.
        If String.IsNullOrEmpty(mobjStyleInfo.VAlign) = False Then Me.TextVAlign = [Enum].Parse(GetType(VAlign), mobjStyleInfo.VAlign, True)

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Source of every parsed property. It must not be Nothing when parsing runs, because its
    ''' members are read directly.
    ''' </summary>
    Dim mobjStyleInfo As StyleInfo
    ''' <summary>
    ''' Assigning a new StyleInfo reparses it immediately and raises events for each property it
    ''' supplies.
    ''' </summary>
    Public Property StyleInfoSimple() As StyleInfo
        Get
            Return mobjStyleInfo
        End Get
        Set(ByVal value As StyleInfo)
            mobjStyleInfo = value
            ' Values from a previous StyleInfo survive for any key the new one omits.
            SetPropertiesFromStyleInfo()
        End Set
    End Property

    Dim mstrFontFamily As String
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1721:PropertyNamesShouldNotMatchGetMethods")> _
    Public Property FontFamily() As String
        Get
            Return mstrFontFamily
        End Get
        Set(ByVal value As String)
            mstrFontFamily = value
            RaiseEvent FontFamilySet(value)
        End Set
    End Property

    Dim mstrFontSize As String
    ''' <summary>
    ''' Kept as the raw text taken from the Font string, with no numeric check.
    ''' </summary>
    Public Property FontSize() As String
        Get
            Return mstrFontSize
        End Get
        Set(ByVal value As String)
            mstrFontSize = value
            RaiseEvent FontSizeSet(value)
        End Set
    End Property

    Dim mFontStyle As FontStyle
    Public Property FontStyle() As FontStyle
        Get
            Return mFontStyle
        End Get
        Set(ByVal value As FontStyle)
            mFontStyle = value
            RaiseEvent FontStyleSet(value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the default Color value until a valid #RRGGBB string is parsed.
    ''' </summary>
    Dim mobjBackColor As Color
    Public Property BackColor() As Color
        Get
            Return mobjBackColor
        End Get
        Set(ByVal value As Color)
            mobjBackColor = value
            RaiseEvent BackColorSet(value)
        End Set
    End Property

    Dim mTextHAlign As Nullable(Of HAlign)
    Public Property TextHAlign() As Nullable(Of HAlign)
        Get
            Return mTextHAlign
        End Get
        Set(ByVal value As Nullable(Of HAlign))
            ' Stores Nothing when no value is given, and the event still fires with the nullable
            ' as passed.
            If value.HasValue Then
                mTextHAlign = value
            Else
                mTextHAlign = Nothing
            End If
            RaiseEvent HorizontalAlignmentSet(value)
        End Set
    End Property

    Dim mTextVAlign As Nullable(Of VAlign)
    Public Property TextVAlign() As Nullable(Of VAlign)
        Get
            Return mTextVAlign
        End Get
        Set(ByVal value As Nullable(Of VAlign))
            If value.HasValue Then
                mTextVAlign = value
            Else
                mTextVAlign = Nothing
            End If
            RaiseEvent VerticalAlignmentSet(value)
        End Set
    End Property

    ''' <summary>
    ''' Unset borders read as None, because None is the enum's zero value.
    ''' </summary>
    Dim mLeftBorder As Border
    Public Property LeftBorder() As Border
        Get
            Return mLeftBorder
        End Get
        Set(ByVal value As Border)
            mLeftBorder = value
            RaiseEvent LeftBorderSet(value)
        End Set
    End Property

    Dim mRightBorder As Border
    Public Property RightBorder() As Border
        Get
            Return mRightBorder
        End Get
        Set(ByVal value As Border)
            mRightBorder = value
            RaiseEvent RightBorderSet(value)
        End Set
    End Property

    Dim mTopBorder As Border
    Public Property TopBorder() As Border
        Get
            Return mTopBorder
        End Get
        Set(ByVal value As Border)
            mTopBorder = value
            RaiseEvent TopBorderSet(value)
        End Set
    End Property

    Dim mBottomBorder As Border
    Public Property BottomBorder() As Border
        Get
            Return mBottomBorder
        End Get
        Set(ByVal value As Border)
            mBottomBorder = value
            RaiseEvent BottomBorderSet(value)
        End Set
    End Property

    ''' <summary>
    ''' Not touched by SetPropertiesFromStyleInfo.
    ''' </summary>
    Dim mstrWidth As String
    Public Property Width() As String
        Get
            Return mstrWidth
        End Get
        Set(ByVal value As String)
            mstrWidth = value
            RaiseEvent WidthSet(value)
        End Set
    End Property

    Dim mstrTextFormat As String
    Public Property TextFormat() As String
        Get
            Return mstrTextFormat
        End Get
        Set(ByVal value As String)
            mstrTextFormat = value
            RaiseEvent TextFormatSet(value)
        End Set
    End Property

#End Region

#Region " EVENTs, Enums and RaiseEvents "

    ''' <summary>
    ''' Member names are the exact texts the parser accepts, including the spelling "Centre".
    ''' </summary>
    Public Enum HAlign
        Left = 0
        Centre = 1
        Right = 2
    End Enum

    Public Enum VAlign
        Top = 0
        Centre = 1
        Bottom = 2
    End Enum

    ''' <summary>
    ''' Names accepted for the TopWeight, BottomWeight, LeftWeight and RightWeight border keys.
    ''' </summary>
    Public Enum Border
        None = 0
        Thin = 1
        Thick = 2
    End Enum

    ''' <summary>
    ''' Each event is raised by its property setter after the new value is stored, whether it was
    ''' set directly or by parsing.
    ''' </summary>
    Public Event FontFamilySet(ByVal fontFamily As String)
    Public Event FontSizeSet(ByVal fontSize As String)
    Public Event FontStyleSet(ByVal fontStyle As FontStyle)
    Public Event BackColorSet(ByVal backColor As Color)
    Public Event HorizontalAlignmentSet(ByVal hAlign As Nullable(Of HAlign))
    Public Event VerticalAlignmentSet(ByVal vAlign As Nullable(Of VAlign))
    Public Event LeftBorderSet(ByVal leftBorder As Border)
    Public Event RightBorderSet(ByVal rightBorder As Border)
    Public Event TopBorderSet(ByVal topBorder As Border)
    Public Event BottomBorderSet(ByVal bottomBorder As Border)
    Public Event WidthSet(ByVal width As String)
    Public Event TextFormatSet(ByVal format As String)

#End Region

End Class
