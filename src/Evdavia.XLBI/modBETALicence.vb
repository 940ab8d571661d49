' Two guard routines that each show a message box and then throw a general Exception: one once the
' current time passes a fixed cutoff, one when a workbook lacks expected named ranges.
Option Explicit On

Module modBETALicence
    Public Sub AssertBETAValid()
        If Now > Date.Parse("01-June-2010") Then
            MsgBox("The BETA evaluation period has been passed - you can no longer use this software")
            Throw New Exception("The BETA evaluation period has been passed - you can no longer use this software")
        End If
    End Sub

    Public Sub AssertWorkbookValidForBETA(ByVal workbook As Object)
        Try
            ' These lookups are late-bound, so a missing Sheet1 or either missing range throws,
            ' and the Catch turns that into the message and a fresh exception.
            Dim y As Object = workbook.Sheets("Sheet1").Range("RawData")
            y = workbook.Sheets("Sheet1").Range("RawDataCols")
        Catch e As Exception
            MsgBox("Sorry, you can't use this software on this workbook as it was not created from Evdavia")
            Throw New Exception("Sorry, you can't use this software on this workbook as it was not created from Evdavia")
        End Try

    End Sub

End Module
