''' <summary>
''' Holds a single group level number as a plain read-write property with no checks.
''' </summary>
Public Class ReportDimension
    Private mlngGroupLevel As Long

    Public Property GroupLevel() As Long
        Get
            GroupLevel = mlngGroupLevel
        End Get
        Set(ByVal Value As Long)
            mlngGroupLevel = Value
        End Set
    End Property

End Class
