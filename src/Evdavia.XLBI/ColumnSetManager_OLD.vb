''' <summary>
''' Stores column definitions for a workbook through Storage, as one record per column in the
''' "columnset" section, and rebuilds column objects from those records each time ColumnSet is read.
''' Data columns are keyed by their raw column's named range and calculated columns by a new GUID. A
''' type marker in the first value slot tells the two apart. Values are passed by position, so the
''' argument order in the add and update calls must match the slot each field is read back from in
''' ColumnSet. RawColumns reads the source columns directly from the data sheet.
''' </summary>
Public Class ColumnSetManager_OLD

    Private mobjWB As Object
    Private mstrDataSheetName As String

    Private mlstColumnSet As List(Of ColumnBase)

    Private Const STATIC_COLUMN_IDENTIFIER As String = "STATIC"
    Private Const CALC_COLUMN_IDENTIFIER As String = "CALC"
    Private Const COLUMNSET_SECTION_IDENTIFIER As String = "columnset"

    Friend Sub New(theBook As Object, dataSheetName As String)
        mobjWB = theBook
        mstrDataSheetName = dataSheetName
    End Sub

    ''' <summary>
    ''' Value slots are type marker, display name, alias, order and tag, and ColumnSet reads them
    ''' back in that order.
    ''' </summary>
    Public Sub AddDataColumn(rawColumn As RawColumn, uniqueAliasName As String, uniqueDisplayName As String, Optional sortOrder As Integer = 0, Optional customTag As String = "")
        Storage.AddSetting(COLUMNSET_SECTION_IDENTIFIER, rawColumn.NamedRange, STATIC_COLUMN_IDENTIFIER, uniqueDisplayName, uniqueAliasName, sortOrder, customTag, "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Unlike data columns, calculated columns put the calculation in the third slot and move the
    ''' alias and tag to the fifth and sixth.
    ''' </summary>
    Public Sub AddCalculatedColumn(uniqueAliasName As String, uniqueDisplayName As String, calculation As String, Optional sortOrder As Integer = 0, Optional customTag As String = "")
        Storage.AddSetting(COLUMNSET_SECTION_IDENTIFIER, Guid.NewGuid.ToString, CALC_COLUMN_IDENTIFIER, uniqueDisplayName, calculation, sortOrder, uniqueAliasName, customTag, "", "", "", "")
    End Sub

    ''' <summary>
    ''' The calculation is checked against the column set as stored now, because ColumnSet is
    ''' re-read from Storage on each call.
    ''' </summary>
    Public Function ParseCalculation(calculation As String, columnPropertyUsedInCalc As ColumnCalculationParser.ColumnPropertyUsedInCalc) As ExpressionParser.ParseResult
        Dim calcParser As New ColumnCalculationParser(ColumnSet, columnPropertyUsedInCalc)
        Return calcParser.Parse(calculation)
    End Function

    ''' <summary>
    ''' Only StaticColumn and CalcColumn are written, and any other ColumnBase type leaves storage
    ''' unchanged. The record is found by ID and must keep the slot layout used when it was added.
    ''' </summary>
    Public Sub UpdateColumn(columnToUpdate As ColumnBase)
        If TypeOf columnToUpdate Is StaticColumn Then
            Dim theColumn As StaticColumn = DirectCast(columnToUpdate, StaticColumn)
            Storage.UpdateSetting(theColumn.ID, STATIC_COLUMN_IDENTIFIER, theColumn.Description, theColumn.AliasName, theColumn.ColumnSetOrder, theColumn.CustomTag, "", "", "", "", "")
        End If

        If TypeOf columnToUpdate Is CalcColumn Then
            Dim theColumn As CalcColumn = DirectCast(columnToUpdate, CalcColumn)
            Storage.UpdateSetting(theColumn.ID, CALC_COLUMN_IDENTIFIER, theColumn.Description, theColumn.Calculation, theColumn.ColumnSetOrder, theColumn.AliasName, theColumn.CustomTag, "", "", "", "")
        End If
    End Sub

    Public Sub DeleteColumn(columnToRemove As ColumnBase)
        Storage.DeleteSetting(columnToRemove.ID)
    End Sub

    ''' <summary>
    ''' New objects are built on every read, so edits to the returned columns are lost unless passed
    ''' to UpdateColumn. Records whose marker matches neither identifier are skipped.
    ''' </summary>
    Public ReadOnly Property ColumnSet As List(Of ColumnBase)
        Get
            Dim storeCols = Storage.GetSectionSettings(COLUMNSET_SECTION_IDENTIFIER, "IGNOREKEYFILTER", "IGNOREIDFILTER")
            Dim cols As New List(Of ColumnBase)
            For Each col In storeCols
                If col.Value1 = STATIC_COLUMN_IDENTIFIER Then
                    Dim theCol As New StaticColumn
                    theCol.ColumnID = col.ID
                    theCol.Name = col.Key
                    theCol.Description = col.Value2
                    theCol.AliasName = col.Value3
                    theCol.ColumnSetOrder = col.Value4
                    theCol.CustomTag = col.Value5
                    cols.Add(theCol)
                End If

                If col.Value1 = CALC_COLUMN_IDENTIFIER Then
                    Dim theCol As New CalcColumn
                    theCol.ColumnID = col.ID
                    theCol.AliasName = col.Value5
                    theCol.Description = col.Value2
                    theCol.Calculation = col.Value3
                    theCol.ColumnSetOrder = col.Value4
                    theCol.CustomTag = col.Value6
                    cols.Add(theCol)
                End If
            Next

            Return cols
        End Get
    End Property

    ''' <summary>
    ''' Returns one RawColumn per column of the sheet's RawDataCols range, named by the value in
    ''' that column's first row. Access is late-bound through Object.
    ''' </summary>
    Public ReadOnly Property RawColumns As List(Of RawColumn)
        Get
            Dim theDataSheet As Object = mobjWB.Worksheets(mstrDataSheetName)
            Dim theNamedRanges As Object = theDataSheet.Range("RawDataCols")

            Dim lstRawColumns As New List(Of RawColumn)

            Dim lintColIndex As Object
            For lintColIndex = 1 To theNamedRanges.Columns.Count
                lstRawColumns.Add(New RawColumn(mstrDataSheetName, theNamedRanges.Cells(1, lintColIndex).Value))
            Next

            Return lstRawColumns
        End Get
    End Property

End Class
