' Defines the objects that describe report columns and custom rows, most of them mapped for
' XmlSerializer through attributes. ReportColumn can also be built from a LINQ to XML element,
' which sets its type, name, display name and style object. ReportCustomRow keeps two ordered
' lists of ReportCustomRowColumnValue entries, left columns and measure columns, and shows them to
' the serializer as arrays. RawColumn is a read-only pair of sheet name and range name.
Imports System.Xml.Serialization
Imports System.Xml.Linq

Public Class RawColumn

    'A "RawColumn" represents a column of data in the Data tab
    'It corrosponds to a "Named Range" in the excel workbook which
    'matches the name of the column

    Private mstrSheetName As String
    Private mstrNamedRange As String

    ''' <summary>
    ''' Friend, so only code in this assembly can create one; both values are fixed after
    ''' construction because no setters exist.
    ''' </summary>
    Friend Sub New(ByVal sheetName As String, ByVal namedRange As String)
        mstrNamedRange = namedRange
        mstrSheetName = sheetName
    End Sub

    Public ReadOnly Property SheetName() As String
        Get
            Return mstrSheetName
        End Get
    End Property

    Public ReadOnly Property NamedRange() As String
        Get
            Return mstrNamedRange
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as NamedRange, so a raw column's name and its range name are always
    ''' identical.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return mstrNamedRange
        End Get
    End Property
End Class

Public Class ReportColumn
    'A ReportColumn represents a hidden instance of an "Ivy Column"
    'on the visible report sheet.  It corrosponds to either a RawColumn
    'or to another (non-hidden) column previously placed on the visible sheet.

    Private mstrName As String 'name of the hidden column
    Private mstrDisplayName As String 'display name of the column
    Private mstrWidth As String
    ''' <summary>
    ''' Defaults to normal, so a column created by the empty constructor, or by the serializer with
    ''' no type attribute, is a normal column.
    ''' </summary>
    Private mColumnType As ReportColumnType = ReportColumnType.normal

    Private mstrDisplayStyle As String
    Private mobjDisplayStyle As StyleInfo
    Private mstrCustomNumberFormat As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal xelToParseFrom As XElement)
        ParseData(xelToParseFrom)
    End Sub

    ''' <summary>
    ''' Width, CustomNumberFormat and DisplayStyleString are left unset here; only type, name,
    ''' display name and the style object come from the element.
    ''' </summary>
    Private Sub ParseData(ByVal xel As XElement)
        'should INCLUDE a column name or NO column name but have a type="spacer"
        'default is that all columns are "normal" unless specified otherwise in the file
        Me.Type = ReportColumnType.normal
        ' The type attribute is compared case-insensitively, so spacer, Spacer and SPACER all give
        ' a spacer, and any other value gives normal.
        If xel.Attribute("type") IsNot Nothing Then
            If xel.Attribute("type").Value.ToUpper = "SPACER" Then
                Me.Type = ReportColumnType.spacer
            Else
                Me.Type = ReportColumnType.normal
            End If
        End If

        ' A name is kept only for a non-spacer column, and a column with no name attribute becomes
        ' a spacer whatever its type said. For example, type="spacer" name="Sales" yields a spacer
        ' with Name left as Nothing, and an element with only displayname also yields a spacer.
        If xel.Attribute("name") IsNot Nothing And Me.Type <> ReportColumnType.spacer Then
            Name = xel.Attribute("name").Value
            Me.Type = ReportColumnType.normal
        Else
            Me.Type = ReportColumnType.spacer
        End If

        If xel.Attribute("displayname") IsNot Nothing Then
            DisplayName = xel.Attribute("displayname").Value
        End If

        ' The style object is built from the same element for every column, spacers included, so
        ' DisplayStyle is set after parsing.
        DisplayStyle = New StyleInfo(xel)
    End Sub


    Public Enum ReportColumnType As Integer
        normal = 1
        spacer = 2
    End Enum

    <XmlAttribute("type")> Public Property Type() As ReportColumnType
        Get
            Return mColumnType
        End Get
        Set(ByVal value As ReportColumnType)
            mColumnType = value
        End Set
    End Property

    <XmlAttribute("name")> Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    <XmlAttribute("displayname")> Public Property DisplayName() As String
        Get
            Return mstrDisplayName
        End Get
        Set(ByVal value As String)
            mstrDisplayName = value
        End Set
    End Property

    <XmlAttribute("width")> Public Property Width() As String
        Get
            Return mstrWidth
        End Get
        Set(ByVal value As String)
            mstrWidth = value
        End Set
    End Property

    ''' <summary>
    ''' This string is the serialized form of the style. It is separate from DisplayStyle, which the
    ''' serializer skips, and nothing in this class keeps the two in step.
    ''' </summary>
    <XmlAttribute("displaystyle")> Public Property DisplayStyleString() As String
        Get
            Return mstrDisplayStyle
        End Get
        Set(ByVal value As String)
            mstrDisplayStyle = value
        End Set
    End Property

    <XmlAttribute("customnumberformat")> Public Property CustomNumberFormat() As String
        Get
            Return mstrCustomNumberFormat
        End Get
        Set(ByVal value As String)
            mstrCustomNumberFormat = value
        End Set
    End Property

    <XmlIgnore()> Public Property DisplayStyle() As StyleInfo
        Get
            Return mobjDisplayStyle
        End Get
        Set(ByVal value As StyleInfo)
            mobjDisplayStyle = value
        End Set
    End Property


End Class

Public Class ReportCustomRow
    'A ReportCustomRow represents a custom row that has been previously added
    'on the visible report sheet.

    Private mstrName As String 'name of the custom row
    ''' <summary>
    ''' Both lists are created with the object, so a new row has empty lists rather than Nothing.
    ''' </summary>
    Private mlstLeftColumnValues As New List(Of ReportCustomRowColumnValue)
    Private mlstMeasureColumnValues As New List(Of ReportCustomRowColumnValue)

    Public Sub New()

    End Sub

    <XmlAttribute("name")> Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns a new array copy, so replacing slots in that array does not change the
    ''' row; use the Add and Delete methods instead. The setter replaces the whole list with the
    ''' given items in order, which is how the serializer fills it on read. Passing Nothing raises a
    ''' NullReferenceException in the For Each.
    ''' </summary>
    <XmlArray("leftcolumns")> <XmlArrayItem("column")> Public Property LeftColumnValues() As ReportCustomRowColumnValue()
        Get
            Return mlstLeftColumnValues.ToArray
        End Get
        Set(ByVal value As ReportCustomRowColumnValue())
            mlstLeftColumnValues.Clear()
            For Each col In value
                mlstLeftColumnValues.Add(col)
            Next
        End Set
    End Property

    ''' <summary>
    ''' This property copies out and replaces in the same way as LeftColumnValues, but for the
    ''' measure list.
    ''' </summary>
    <XmlArray("measurecolumns")> <XmlArrayItem("column")> Public Property MeasureColumnValues() As ReportCustomRowColumnValue()
        Get
            Return mlstMeasureColumnValues.ToArray
        End Get
        Set(ByVal value As ReportCustomRowColumnValue())
            mlstMeasureColumnValues.Clear()
            For Each col In value
                mlstMeasureColumnValues.Add(col)
            Next
        End Set
    End Property

    Public Sub AddLeftColumnValue(ByVal leftColumnValue As ReportCustomRowColumnValue)
        mlstLeftColumnValues.Add(leftColumnValue)
    End Sub

    ''' <summary>
    ''' Removes the first entry that is the same object, because this class does not override
    ''' Equals; an entry that is not in the list is ignored.
    ''' </summary>
    Public Sub DeleteLeftColumnValue(ByVal leftColumnValue As ReportCustomRowColumnValue)
        mlstLeftColumnValues.Remove(leftColumnValue)
    End Sub

    Public Sub AddMeasureColumnValue(ByVal measureColumnValue As ReportCustomRowColumnValue)
        mlstMeasureColumnValues.Add(measureColumnValue)
    End Sub

    ''' <summary>
    ''' Uses the same reference-based removal as DeleteLeftColumnValue, applied to the measure list.
    ''' </summary>
    Public Sub DeleteMeasureColumnValue(ByVal measureColumnValue As ReportCustomRowColumnValue)
        mlstMeasureColumnValues.Remove(measureColumnValue)
    End Sub

End Class

Public Class ReportCustomRowColumnValue

    Private mstrColumnName As String 'name of the custom value column
    Private mstrValue As String
    ''' <summary>
    ''' Defaults to data when no type attribute is read.
    ''' </summary>
    Private mValueType As ValueType = ValueType.data
    Private mblnSpanAll As Boolean

    Public Enum ValueType As Integer
        data = 1
        calc = 2
    End Enum

    Public Sub New()

    End Sub

    <XmlAttribute("type")> Public Property Type() As ValueType
        Get
            Return mValueType
        End Get
        Set(ByVal value As ValueType)
            mValueType = value
        End Set
    End Property

    <XmlAttribute("name")> Public Property ColumnName() As String
        Get
            Return mstrColumnName
        End Get
        Set(ByVal value As String)
            mstrColumnName = value
        End Set
    End Property

    <XmlAttribute("value")> Public Property Value() As String
        Get
            Return mstrValue
        End Get
        Set(ByVal value As String)
            mstrValue = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False when the attribute is absent.
    ''' </summary>
    <XmlAttribute("spanall")> Public Property SpanAll() As Boolean
        Get
            Return mblnSpanAll
        End Get
        Set(ByVal value As Boolean)
            mblnSpanAll = value
        End Set
    End Property

End Class
