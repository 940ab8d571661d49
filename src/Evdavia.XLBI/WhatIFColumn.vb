''' <summary>
''' Holds a text description paired with a worksheet column number. Both values are plain read/write
''' properties with no validation or range checks.
''' </summary>
Public Class WhatIFColumn

    Private mstrDesc As String
    Private mlngColumn As Long

    Public Property Description As String
        Get
            Return mstrDesc
        End Get
        Set(value As String)
            mstrDesc = value
        End Set
    End Property

    Public Property Column As Long
        Get
            Return mlngColumn
        End Get
        Set(value As Long)
            mlngColumn = value
        End Set
    End Property

End Class
