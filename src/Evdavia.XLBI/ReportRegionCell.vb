Imports System.Xml.Serialization
Imports System.Xml

''' <summary>
''' Report region cell encapsulates a cell in a row or section definition, together with its formatting and value (which can either
''' be a static string or a data field)
''' </summary>
''' <remarks>There are rare situations (if at all) where a programmer needs to modify row formatting in this class. In most
''' circumstances, modifying cell formatting with code is unnecessary. This is meant for internal Evdavia Server use.
''' <seealso cref="ReportRegionRow"></seealso></remarks>

Public Class ReportRegionCell
    Private mobjStyleInfo As StyleInfo
    Private mValueType As CellValueType
    Private mstrValue As String
    Private mlngColumnSpan As Long


    ''' <summary>
    ''' Stored by member name in the "type" attribute, so renaming a member breaks existing
    ''' templates.
    ''' </summary>
    Public Enum CellValueType
        Blank = 1
        Text = 2
        DataField = 3
        Calc = 4
    End Enum
    ''' <summary>
    ''' How many columns does this cell span?
    ''' </summary>
    ''' <value>Number of columns that the cell should span. To remove merge of cells, set ColumnSpan to 1.</value>
    ''' <remarks>This can be called to setup a cell going over two or more columns</remarks>

    <XmlAttribute("columnspan")> _
    Public Property ColumnSpan() As Long
        Get
            Return mlngColumnSpan
        End Get
        Set(ByVal value As Long)
            mlngColumnSpan = value
        End Set
    End Property

    Public Sub New()
        ' XmlSerializer runs this constructor too, so a stored cell without a columnspan attribute
        ' reads back spanning one column, and one without a type as text.
        ColumnSpan = 1
        ValueType = CellValueType.Text
    End Sub

    <XmlAttribute("type")> _
        Public Property ValueType() As CellValueType
        Get
            Return mValueType
        End Get
        Set(ByVal value As CellValueType)
            mValueType = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the string for the cell value - either the text or data field
    ''' </summary>
    ''' <value>String value for the description</value>
    ''' <remarks>This is the string that gets displayed</remarks>
    <XmlAttribute("value")> _
    Public Property Value() As String
        Get
            Return mstrValue
        End Get
        Set(ByVal value As String)
            mstrValue = value
        End Set
    End Property
    ''' <summary>
    ''' The style information of the cell
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>

    <XmlElement("style")> _
    Public Property Style() As StyleInfo
        Get
            ' Can be Nothing, because nothing here creates a default style.
            Return mobjStyleInfo
        End Get
        Set(ByVal value As StyleInfo)
            mobjStyleInfo = value
            End Set
    End Property
    ''' <summary>
    ''' Clears the contents (text and type) of the current cell
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()

        ' Clears the content only; ColumnSpan and Style are kept.
        Value = ""
        ValueType = CellValueType.Blank

    End Sub

End Class
