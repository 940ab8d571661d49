''' <summary>
''' The report renderer's grouping text. Only the member that refresh calls is here.
''' </summary>
Public Class ExcelReportRenderer

    ''' <summary>
    ''' Level 1 returns the description unchanged; each deeper level indents it by two spaces.
    ''' </summary>
    Public Shared Function GetGroupingDescIndented(ByVal description As String, ByVal level As Integer) As String
        Return Space((level - 1) * 2) & description
    End Function

End Class
