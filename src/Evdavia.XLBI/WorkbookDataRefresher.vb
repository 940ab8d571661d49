' Refreshes the data on each visible worksheet of a late-bound workbook that WorkbookInspector
' reports as generated, using a new RefreshDataHandler for each sheet.
Option Explicit On

Public Class WorkbookDataRefresher


    Public Sub New(ByVal workBook As Object)
        mobjWB = workBook
    End Sub

    Public Sub RefreshWorkbookData()

        Dim objSheet As Object
        Dim objRDH As RefreshDataHandler

        For Each objSheet In mobjWB.Worksheets
            If WorkbookInspector.WasWorksheetGeneratedByGenie(mobjWB, objSheet.Name) Then
                ' -1 is the visible state, so hidden and very hidden sheets are skipped.
                If objSheet.Visible = -1 Then
                    'setup refresh data object
                    objRDH = New RefreshDataHandler(objSheet)
                    objRDH.RefreshData()
                End If
            End If
        Next

    End Sub

    Private mobjWB As Object

   
End Class
