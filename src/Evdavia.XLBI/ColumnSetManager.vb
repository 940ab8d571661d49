' Answers workbook-level questions before a column set is built: whether a serialised column set
' exists, and whether a data-sheet column holds one distinct value per data row.
Option Strict Off
Option Explicit On
Imports System.Xml.Serialization

Public Class ColumnSetManager

    Private mobjWB As Object
    Private mstrDataSheet As String

    Public Sub New(ByVal workbook As Object, ByVal sourceDataSheetName As String)
        mobjWB = workbook
        mstrDataSheet = sourceDataSheetName
    End Sub

    Public Function DoesColumnSetExist() As Boolean

        Dim theCustomXMLPart As Object
        theCustomXMLPart = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, ColumnSet.COLUMNSET_IDENTIFIER)
        DoesColumnSetExist = Not theCustomXMLPart Is Nothing

    End Function

    Public Function IsWannabeIdentifierColumnUnique(ByVal columnName As String) As Boolean
        Dim theCount As Long

        ' The end of the used range in column 1, minus the header row, gives the data row count.
        ' For example, a used range ending at row 11 gives 10 rows, so the column counts as unique
        ' only with exactly 10 distinct values.
        theCount = modExcelUtilities.GetUsedRangeRowEnd(mobjWB, mstrDataSheet, 1, False)
        theCount = theCount - 1 'adjust for header

        Dim theDistinctValues As List(Of String)
        theDistinctValues = GetDistinctRangeColumn1Values(mobjWB, mstrDataSheet, columnName, 1)

        IsWannabeIdentifierColumnUnique = (theDistinctValues.Count = theCount)

    End Function

End Class
