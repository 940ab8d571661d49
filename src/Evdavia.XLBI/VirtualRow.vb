' Maps one row definition to and from XML, with a string attribute and a list of cells serialized
' as a "cells" element holding "cell" items.
Imports System.Xml.Serialization

Public Class VirtualRow
    Dim mlstVirtualCells As New List(Of VirtualCell)
    Dim mstrNewRowForEveryDistinctValueInColumn As String

    <XmlAttribute("newrowforeverydistinctvalueincolumn")> Public Property NewRowForEveryDistinctValueInColumn() As String
        Get
            Return mstrNewRowForEveryDistinctValueInColumn
        End Get
        Set(ByVal value As String)
            mstrNewRowForEveryDistinctValueInColumn = value
        End Set
    End Property

    <XmlArray("cells"), XmlArrayItem("cell")> Public Property Cells() As VirtualCell()
        Get
            ' ToArray returns a new array on each read, so replacing slots in it leaves the stored
            ' list unchanged, though the cell objects are shared.
            Return mlstVirtualCells.ToArray
        End Get
        Set(ByVal value As VirtualCell())
            ' Clearing first makes assignment replace the cells rather than append, so setting
            ' twice keeps only the last array's cells.
            mlstVirtualCells.Clear()
            For Each objCell As VirtualCell In value
                mlstVirtualCells.Add(objCell)
            Next
        End Set
    End Property

End Class
