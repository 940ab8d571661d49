''' <summary>
''' Holds the settings for one column of rendered output as plain state. Each property reads and
''' writes its own private field with no checks, conversion or side effects, so the order in which
''' properties are set does not matter. Until assigned, strings are Nothing, flags are False,
''' numbers are zero and the column type is 0.
''' </summary>
Public Class RenderColumn
    Private mstrNamedRangeName As String
    Private mlngColNumber As Long
    Private mstrColGroupSuffix As String
    Private mstrColGroupData As String

    ''' <summary>
    ''' Type here resolves to the nested RenderColumn.Type enum, not System.Type, because the
    ''' class's own member is found first, so this field stores a column kind rather than a runtime
    ''' type.
    ''' </summary>
    Private mColType As Type
    Private mdblWidth As Double
    Private mobjColumnSetColumn As ColumnBase
    Private mobjNativeReportColumn As ColumnBase
    Private mblnSubtotalled As Boolean
    Private mblnHiddenColumn As Boolean
    Private mblnZeroWidthColumn As Boolean
    Private mstrCustomNumberFormat As String
    Private mstrValueCalc As String
    Private mstrValue As String


#Region " PROPERTIES "

    ''' <summary>
    ''' Backed by mobjColumnSetColumn even though the property name differs from the field name, so
    ''' any change should follow the field.
    ''' </summary>
    Public Property NativeColumnSetColumn() As ColumnBase
        Get
            Return mobjColumnSetColumn
        End Get
        Set(ByVal value As ColumnBase)
            mobjColumnSetColumn = value
        End Set
    End Property

    Public Property NamedRangeName() As String
        Get
            Return Me.mstrNamedRangeName
        End Get
        Set(ByVal value As String)
            Me.mstrNamedRangeName = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Long, which is a 64-bit integer in VB.NET; no range check is made, so zero or
    ''' negative numbers are kept as given.
    ''' </summary>
    Public Property ColumnNumber() As Long
        Get
            Return mlngColNumber
        End Get
        Set(ByVal value As Long)
            mlngColNumber = value
        End Set
    End Property

    Public Property ColType() As Type
        Get
            Return mColType
        End Get
        Set(ByVal value As Type)
            mColType = value
        End Set
    End Property

    Public Property Width() As Double
        Get
            Return mdblWidth
        End Get
        Set(ByVal value As Double)
            mdblWidth = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return mstrValue
        End Get
        Set(ByVal value As String)
            ' IMPORTANT NOTE:  ALL THIRD PARTY CONTROLS EXPECTS THIS VALUE TO BE A STRING.  
            ' PLEASE DO NOT CHANGE THIS VALUE TO ANY OTHER TYPE. PLEASE DO NOT DELETE THIS NOTE.
            mstrValue = value
        End Set
    End Property

    'property to look up the Value with calcs
    Public Property ValueCalc() As String
        Get
            Return mstrValueCalc
        End Get
        Set(ByVal value As String)
            mstrValueCalc = value
        End Set
    End Property

    Public Property Subtotalled() As Boolean
        Get
            Return Me.mblnSubtotalled
        End Get
        Set(ByVal value As Boolean)
            Me.mblnSubtotalled = value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return Me.mblnHiddenColumn
        End Get
        Set(ByVal value As Boolean)
            Me.mblnHiddenColumn = value
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from Width and Hidden: setting this flag leaves mdblWidth unchanged.
    ''' </summary>
    Public Property ZeroWidth() As Boolean
        Get
            Return Me.mblnZeroWidthColumn
        End Get
        Set(ByVal value As Boolean)
            Me.mblnZeroWidthColumn = value
        End Set
    End Property

    Public Property GroupSuffix() As String
        Get
            Return mstrColGroupSuffix
        End Get
        Set(ByVal value As String)
            mstrColGroupSuffix = value
        End Set
    End Property

    Public Property GroupData() As String
        Get
            Return mstrColGroupData
        End Get
        Set(ByVal value As String)
            mstrColGroupData = value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given with no validation here, and it stays Nothing if never set.
    ''' </summary>
    Public Property CustomNumberFormat() As String
        Get
            Return Me.mstrCustomNumberFormat
        End Get
        Set(ByVal Value As String)
            Me.mstrCustomNumberFormat = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Numbering starts at 1 and each later member counts up by one, so RawTextXREF is 2 and
    ''' StaticValue is 7; an unset ColType of 0 therefore matches no member.
    ''' </summary>
    Public Enum Type
        RawText = 1
        RawTextXREF
        RawNumber
        Calc
        Spacer
        Custom
        StaticValue
    End Enum

End Class
