Imports System.Xml.Serialization

''' <summary>
''' Report Region Row contains a collection of Report Region Cell objects, and the height of the row for a set of cells that are to be rendered on a spreadsheet 
''' form.  The report region for rendering would contain many rows that are zipped (along with a corresponding data source) to appear as line items in an invoice or
''' similar line items in a report.
''' </summary>
''' <remarks>At this stage, this rendering mechanism is only used for ReportDefinitions, however in the future this may form the foundation of even rendering Data Export
''' Templates, which are linked to a special set of export reports BI wishes to use.</remarks>
''' <seealso cref="ReportRegion"></seealso>
Public Class ReportRegionRow

    ''' <summary>
    ''' Cells and Height carry no XML attributes, so XmlSerializer writes them as elements named
    ''' after the properties. Renaming either property changes the stored XML.
    ''' </summary>
    Private mdblHeight As Double
    ''' <summary>
    ''' Created with the instance so that AddCell works on a new or deserialized row.
    ''' </summary>
    Private mlstCells As New List(Of ReportRegionCell)

    ''' <summary>
    ''' Gets or sets the list of cells belonging to this report region row.
    ''' </summary>
    ''' <value>Array of report region cells</value>
    ''' <remarks></remarks>

    Public Property Cells() As ReportRegionCell()
        Get
            ' Returns a new array on each call. The cells in it are the same objects the row
            ' holds.
            Return mlstCells.ToArray
        End Get
        Set(ByVal value As ReportRegionCell())
            ' Replaces the list with the passed cells, keeping the cell references but not the
            ' array. Passing Nothing throws after the list is cleared.
            mlstCells.Clear()
            For Each c As ReportRegionCell In value
                mlstCells.Add(c)
            Next
        End Set
    End Property
    ''' <summary>
    ''' The height of the report region row, in points (72 points = 1 inch)
    ''' </summary>
    ''' <value>The height as a double in points</value>
    ''' <remarks></remarks>
    Public Property Height() As Double
        Get
            Return mdblHeight
        End Get
        Set(ByVal value As Double)
            ' Stored as given, with no range check on the height.
            mdblHeight = value
        End Set
    End Property
    ''' <summary>
    ''' Adds the provided cell to the list of cells in the ReportRegionRow
    ''' </summary>
    ''' <param name="cell">The report cell object to add to the current row</param>
    ''' <remarks>Enables adding a cell to a row. It doesn't clone the report cell and add it to the collection: it adds the reference of that cell (so if the cell instance is
    ''' modified, so is the one in the row).</remarks>

    Public Sub AddCell(ByVal cell As ReportRegionCell)
        mlstCells.Add(cell)
    End Sub
    ''' <summary>
    ''' Removes the given cell from the cell list
    ''' </summary>
    ''' <param name="cell">The cell to remove from the cell list</param>
    ''' <remarks>If the cell doesn't exist in the list of cells, no error will be thrown.</remarks>
    ''' <seealso cref="Cells"></seealso>
    Public Sub RemoveCell(ByVal cell As ReportRegionCell)
        mlstCells.Remove(cell)
    End Sub
    ''' <summary>
    ''' Inserts the given cell before another cell in the cell collection
    ''' </summary>
    ''' <param name="cellToInsert">The cell to insert before the second parameter</param>
    ''' <param name="cellToInsertBefore">The reference cell to insert the first parameter before</param>
    ''' <remarks>Throws an exception if <paramref name="cellToInsertBefore"></paramref> is not found</remarks>
    ''' <exception cref="System.ArgumentOutOfRangeException">if <paramref name="cellToInsertBefore"></paramref> is not found</exception>

    Public Sub InsertCellBefore(ByVal cellToInsert As ReportRegionCell, ByVal cellToInsertBefore As ReportRegionCell)

        ' As with InsertRowBefore, an absent reference cell gives index -1 and Insert throws. With
        ' cells A, B, inserting X before A uses index 0 and gives X, A, B.
        mlstCells.Insert(mlstCells.IndexOf(cellToInsertBefore), cellToInsert)

    End Sub

End Class
