''' <summary>
''' Pairs a token string with the actual value that goes with it. Both are plain read-write strings
''' with no validation or events.
''' </summary>
Public Class TokenActualValuePair

    Dim mstrToken As String
    Public Property Token() As String
        Get
            Return mstrToken
        End Get
        Set(ByVal value As String)
            mstrToken = value
        End Set
    End Property

    Dim mstrActualValue As String
    Public Property ActualValue() As String
        Get
            Return mstrActualValue
        End Get
        Set(ByVal value As String)
            mstrActualValue = value
        End Set
    End Property

End Class
