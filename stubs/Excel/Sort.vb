' Stand-in for Excel's Sort and SortFields objects (Excel's COM object model): a sheet's sort
' settings, applied by ClosedXML's stable sort of the rows of a range.
Public Class Sort
    Private mRange As Range

    Public ReadOnly Property SortFields As New SortFields()
    ''' <summary>1 (xlYes) keeps the first row out of the sort; 0 (xlGuess) is taken as no header.</summary>
    Public Property Header As Integer
    Public Property MatchCase As Boolean
    ''' <summary>Only 1 (xlTopToBottom), sorting rows, is done.</summary>
    Public Property Orientation As Integer = 1
    ''' <summary>xlPinYin or xlStroke; both order only Chinese text differently.</summary>
    Public Property SortMethod As Integer = 1

    Public Sub SetRange(Rng As Range)
        mRange = Rng
    End Sub

    Public Sub Apply()
        mRange.SortRows(SortFields.Keys, MatchCase, Header = 1)
    End Sub
End Class

Public Class SortFields
    ''' <summary>The sheet columns to sort on, first key first, and whether each is ascending.</summary>
    Friend ReadOnly Keys As New List(Of (Column As Integer, Ascending As Boolean))

    Public Sub Clear()
        Keys.Clear()
    End Sub

    ''' <summary>Sorts on Key's column, ascending unless Order is 2 (xlDescending), by value.</summary>
    Public Sub Add(Key As Range, Optional SortOn As Integer = 0, Optional Order As Integer = 1, Optional DataOption As Integer = 0)
        Keys.Add((Key.Column, Order <> 2))
    End Sub
End Class
