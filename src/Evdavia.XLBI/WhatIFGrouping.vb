''' <summary>
''' Describes a labelled group of worksheet rows: its description, the row number of the group
''' itself, and the first and last row numbers of its data. Each value is a plain read/write
''' property. Nothing checks that the start row comes before the end row or that the row numbers are
''' positive.
''' </summary>
Public Class WhatIFGrouping

    Private mstrDesc As String
    Private mlngGroupRow As Long
    Private mlngDataStartRow As Long
    Private mlngDataEndRow As Long

    Public Property Description As String
        Get
            Return mstrDesc
        End Get
        Set(value As String)
            mstrDesc = value
        End Set
    End Property

    Public Property GroupRow As Long
        Get
            Return mlngGroupRow
        End Get
        Set(value As Long)
            mlngGroupRow = value
        End Set
    End Property

    Public Property DataStartRow As Long
        Get
            Return mlngDataStartRow
        End Get
        Set(value As Long)
            mlngDataStartRow = value
        End Set
    End Property

    Public Property DataEndRow As Long
        Get
            Return mlngDataEndRow
        End Get
        Set(value As Long)
            mlngDataEndRow = value
        End Set
    End Property

End Class
