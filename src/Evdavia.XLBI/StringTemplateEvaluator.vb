''' <summary>
''' Fills a template by replacing each {Name} placeholder with the value VariableEvaluator returns
''' for that variable, in list order, evaluating only variables whose placeholder is present.
''' </summary>
Public Class StringTemplateEvaluator
    Public Shared Function EvaluateStringTemplate(ByVal workbook As Object, ByVal sourceSheetName As String, ByVal stringTemplate As String, ByVal variableList As List(Of ReportVariable)) As String
        Dim s As String = stringTemplate
        Dim v As ReportVariable
        For Each v In (variableList)
            ' {} variables can be embedded in the string
            If InStr(s, "{" & v.Name & "}", CompareMethod.Text) > 0 Then
                Dim rs As String
                rs = VariableEvaluator.Evaluate(workbook, sourceSheetName, v, variableList)
                ' Text compare replaces every case variant, such as {name} and {NAME}.
                s = Replace(s, "{" & v.Name & "}", rs, , , CompareMethod.Text)
            End If
        Next
        EvaluateStringTemplate = s
    End Function
End Class
