''' <summary>
''' Resolves folder paths from the workbook name ENG_BI_REPOS_PATH, and throws if that name is
''' missing. DoesNameExist checks for the name by reading it and treats any exception as absence.
''' NamedRangeToString removes the first "=", then the first and last characters, so ="C:\Data"
''' becomes C:\Data. WrapPath then adds a trailing backslash unless one is already there, and an
''' empty path is left as it is. GetReportingTreesPath appends ReportTrees\ to that result.
''' </summary>
Public Class WorkbookHelper
    Public Function GetReportingTreesPath(ByVal genieWorkbook As Object) As String
        Return GetMetaDataPath(genieWorkbook) + "ReportTrees\"
    End Function
    Public Function GetMetaDataPath(ByVal genieWorkbook As Object) As String
        Dim path As String

        If DoesNameExist("ENG_BI_REPOS_PATH", genieWorkbook) Then
            path = NamedRangeToString(genieWorkbook.Names.Item("ENG_BI_REPOS_PATH").Value)
        Else
            Throw New Exception("ENG_BI_REPOS_PATH named range does not exist")
        End If

        If path.Length > 0 Then path = WrapPath(path)

        Return path
    End Function

    Public Function DoesNameExist(ByVal Name As String, ByRef TheBook As Object, Optional ByVal ThrowError As Boolean = False) As Boolean
        Try
            Dim NameValue As String = TheBook.Names(Name).Value
            Return True
        Catch ex As Exception
            If ThrowError Then Throw New Exception("The named range [" & Name & "] already exists.")
            Return False
        End Try
    End Function

    Public Function NamedRangeToString(ByVal NameRange As String) As String
        NameRange = Replace(NameRange, "=", "", 1, 1)

        'Trim the left most and right most characters
        NameRange = Mid(NameRange, 2)
        NameRange = Left(NameRange, Len(NameRange) - 1)

        Return NameRange

    End Function

    Public Function WrapPath(ByVal Path As String) As String
        Return Path & IIf(Right(Path, 1) = "\", "", "\")
    End Function
End Class
