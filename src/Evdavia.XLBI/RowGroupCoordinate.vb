''' <summary>
''' Describes one run of worksheet rows as a StartRow to EndRow span with an outline Level. It also
''' carries an IsRawData flag and an untyped TempTag slot where callers can attach data.
''' RowGroupCoordinates creates, shifts and orders these spans. The properties themselves do no
''' validation.
''' </summary>
Public Class RowGroupCoordinate
    ''' <summary>
    ''' EndRow is inclusive: a single-row span has EndRow equal to StartRow, which is how AppendRow
    ''' and RefreshCoordinates build them.
    ''' </summary>
    Private mlngStartRow As Long
    Private mlngEndRow As Long
    Private mblnIsRawData As Boolean
    Private mintLevel As Short
    Private mobjTempTag As Object

    Public Property StartRow() As Long
        Get
            StartRow = mlngStartRow
        End Get
        Set(ByVal Value As Long)
            mlngStartRow = Value
        End Set
    End Property

    Public Property EndRow() As Long
        Get
            EndRow = mlngEndRow
        End Get
        Set(ByVal Value As Long)
            mlngEndRow = Value
        End Set
    End Property


    Public Property IsRawData() As Boolean
        Get
            IsRawData = mblnIsRawData
        End Get
        Set(ByVal Value As Boolean)
            mblnIsRawData = Value
        End Set
    End Property

    Public Property Level() As Short
        Get
            Level = mintLevel
        End Get
        Set(ByVal Value As Short)
            mintLevel = Value
        End Set
    End Property

    Public Property TempTag() As Object
        Get
            TempTag = mobjTempTag
        End Get
        Set(ByVal Value As Object)
            mobjTempTag = Value
        End Set
    End Property

End Class
