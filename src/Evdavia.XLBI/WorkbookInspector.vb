''' <summary>
''' Inspects a workbook passed late-bound as Object, mostly by probing for named ranges and treating
''' any exception as absence. A sheet counts as generated when its XLGENIE_ID_COL range resolves,
''' and the master-data check is left to ColumnSet. The unlicense routine deletes three workbook
''' names, each in its own Try so a missing name does not stop the rest. The first-sheet check turns
''' a failed RawDataCols lookup into FirstWorksheetNotValidException and passes silently when the
''' workbook is Nothing.
''' </summary>
Public Class WorkbookInspector

    Public Shared Function DoesGenieMasterDataExist(workbook As Object) As Boolean
        Return ColumnSet.ExistsInWorkbook(workbook)
    End Function

    Public Shared Function WasWorksheetGeneratedByGenie(workbook As Object, sheetName As String) As Boolean
        Try
            Dim x = workbook.Sheets(sheetName).Range("XLGENIE_ID_COL")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub UnlicenseWorkbook(workbook As Object)
        Try
            workbook.Names("ENG_BI_LBI").Delete()
        Catch ex As Exception
        End Try
        Try
            workbook.Names("ENG_BI_TLA").Delete()
        Catch ex As Exception
        End Try
        Try
            workbook.Names("ENG_BI_TL").Delete()
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub AssertWorkbookFirstSheetValid(workbook As Object)
        Try
            If Not workbook Is Nothing Then
                Dim x = workbook.Worksheets(1).Range("RawDataCols")
            End If
        Catch ex As Exception
            Throw New FirstWorksheetNotValidException
        End Try
    End Sub

End Class
