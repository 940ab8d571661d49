Imports System.Xml.Serialization

''' <summary>
''' The report region groups a set of report region row instances together. It forms the basis for both Section regions and body rows in a ReportDefinition. 
''' The regions enable rendering a set of cells to a row or multiple rows on the screen, and indicating a data source to repeat for the row (or
''' if multiple data sources, zip these up and render multiple rows)
''' </summary>
''' <remarks>Region information is also how Evdavia stores combined group of cells - in the previous version of Evdavia, attributes for ranges were written to specify
''' as to which cells should be combined together as regions, and special formatting templates applied (i.e. the first cell of each region framed in black, all else in grey).</remarks>
''' <seealso cref="ReportRegionRow"></seealso>
Public Class ReportRegion

    ''' <summary>
    ''' Rows are written under a "rows" element with one "row" element each, in list order, and that
    ''' order is kept when read back.
    ''' </summary>
    Private mlstRows As New List(Of ReportRegionRow)

    ''' <summary>
    ''' Gets or sets the array of rows in this report region. For setting, it dereferences the variable provided.
    ''' </summary>
    ''' <value>Sets an array of report rows</value>
    ''' <remarks>Each report region row has an array of cells that compromise it - see <see cref="ReportRegionRow.Cells">ReportRegionRow.Cells</see></remarks>
    ''' <example>Sample code below builds a header cell for a row
    ''' <code>Private Function GetHeaderCell(ByVal header As String) As ReportRegionCell()
    ''' 
    '''     Dim cell As XLBI.ReportRegionCell
    ''' 
    '''     cell = New XLBI.ReportRegionCell With {.Value = header}
    ''' 
    '''     'Special precautions if it's the heading of a set of data fields
    '''     If header = "DATA FIELD" Then
    ''' 
    '''         cell.Value = "DataField"
    '''         cell.ValueType = XLBI.ReportRegionCell.CellValueType.Text
    ''' 
    '''     ElseIf header = "WRITE VALUE" Then
    ''' 
    '''         cell.ValueType = XLBI.ReportRegionCell.CellValueType.DataField
    ''' 
    ''' 
    '''     End If
    ''' 
    '''     GetHeaderCell = {cell}
    '''     
    ''' End Function</code></example>

    <XmlArray("rows"), XmlArrayItem("row")> _
    Public Property Rows() As ReportRegionRow()
        Get
            ' Returns a copy of the list as an array. The rows in it are shared with the region.
            Return mlstRows.ToArray
        End Get
        Set(ByVal value As ReportRegionRow())

            ' The elements are copied into the internal list rather than keeping the passed array,
            ' so later changes to that array have no effect. Passing Nothing throws after the list
            ' is cleared.
            mlstRows.Clear()
            For Each row As ReportRegionRow In value
                mlstRows.Add(row)
            Next

        End Set
    End Property
    ''' <summary>
    ''' Adds a row to the report region
    ''' </summary>
    ''' <param name="row">The report region row to add to the section list region</param>
    ''' <remarks>Simply adds this row to internal collection</remarks>

    Public Sub AddRow(ByVal row As ReportRegionRow)
        ' Adds the reference with no copy and no duplicate check.
        mlstRows.Add(row)
    End Sub
    ''' <summary>
    ''' Deletes a row from a Report region
    ''' </summary>
    ''' <param name="row">The ReportRegionRow object to remove</param>
    ''' <remarks>Simply removes it from the collection.</remarks>

    Public Sub DeleteRow(ByVal row As ReportRegionRow)
        ' Removes the first occurrence by reference. A row that is not in the region is ignored.
        mlstRows.Remove(row)
    End Sub
    ''' <summary>
    ''' Inserts a given row before another row in the Rows collection
    ''' </summary>
    ''' <param name="rowToInsert">The row to insert before the second parameter</param>
    ''' <param name="rowToInsertBefore">The reference row to insert the first before</param>
    ''' <remarks>Throws an exception if <paramref name="rowToInsertBefore"></paramref> is not found in the list of Rows.</remarks>
    ''' <exception cref="System.ArgumentOutOfRangeException">if <paramref name="rowToInsertBefore"></paramref> is not found in the list of Rows</exception>

    Public Sub InsertRowBefore(ByVal rowToInsert As ReportRegionRow, ByVal rowToInsertBefore As ReportRegionRow)
        ' IndexOf gives -1 when the reference row is absent, and Insert then throws
        ' ArgumentOutOfRangeException. With rows A, B, inserting X before B uses index 1 and gives
        ' A, X, B.
        mlstRows.Insert(mlstRows.IndexOf(rowToInsertBefore), rowToInsert)
    End Sub


End Class
