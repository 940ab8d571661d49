''' <summary>
''' Validates a formula string against a caller-supplied list of operator tokens and a list of
''' allowed operand names, collecting every problem instead of stopping at the first. Parse runs its
''' checks in order: bracket counts, operand names, stray characters and, only when those all pass,
''' a grouping pass that collapses innermost bracket pairs to check the shape of each group.
''' GetCharPositions serves that grouping pass. The default indexer exposes GetDistinctOperands for
''' listing the names a formula uses.
''' </summary>
Public Class ExpressionParser
    ''' <summary>
    ''' Operators are replaced as literal text in list order, so a multi-character operator must
    ''' come before any shorter operator contained in it.
    ''' </summary>
    Private mlstOperators As New List(Of String)
    ''' <summary>
    ''' A non-numeric operand must equal one of these names, and empty entries are ignored by Parse.
    ''' </summary>
    Private mlstLegalOperands As New List(Of String)

    ''' <summary>
    ''' ErrorData holds the bracket shortfall as a number for bracket errors, the offending text for
    ''' InvalidOperand, one character for InvalidCharacter, and an empty string otherwise.
    ''' </summary>
    Public Class ParseError
        Public Enum ErrorType
            MissingOpeningBrackets = 1
            MissingClosingBrackets = 2
            InvalidCharacter = 3
            InvalidOperand = 4
            MissingOperand = 5
            InvalidExpression = 6
        End Enum

        Public Type As ErrorType
        Public ErrorData As String
    End Class

    ''' <summary>
    ''' Parse sets Success to True at the start and only ever changes it to False alongside an added
    ''' error, so it is True exactly when Errors is empty.
    ''' </summary>
    Public Class ParseResult
        Public Success As Boolean
        Public Errors As New List(Of ParseError)
    End Class

    ''' <summary>
    ''' The caller's lists replace the field initializers and are used as given by every later
    ''' parse.
    ''' </summary>
    Public Sub New(operators As List(Of String), legalOperands As List(Of String))
        mlstOperators = operators
        mlstLegalOperands = legalOperands
    End Sub

    ''' <summary>
    ''' Returns the zero-based index of each occurrence in ascending order, or Nothing for a null or
    ''' empty string. For "(a+(b))" and '(' the result is {0, 3}.
    ''' </summary>
    Private Function GetCharPositions(fromString As String, charToCheck As Char) As Integer()
        Dim arrMatchPositions As Integer()

        arrMatchPositions = Nothing

        If String.IsNullOrEmpty(fromString) Then
            Return Nothing
        End If

        arrMatchPositions = fromString.Select(Function(obj,
                                                       index) New With {.cindex = index,
                                                                        .c = fromString(index)}) _
                                        .Where(Function(obj,
                                                        x) obj.c = charToCheck) _
                                        .Select(Function(obj,
                                                         cout) obj.cindex) _
                                        .ToArray()

        Return arrMatchPositions
    End Function

    ''' <summary>
    ''' As the default property, parser(expression) lists the distinct operand texts without
    ''' validating them.
    ''' </summary>
    Default Public ReadOnly Property DistinctOperands(expression As String) As List(Of String)
        Get
            Return GetDistinctOperands(expression)
        End Get
    End Property

    ''' <summary>
    ''' Brackets and operators become "|" and each segment is trimmed. With operators + and *, "(a +
    ''' b) * a" becomes "|a | b| | a", which yields a, b, a and returns a, b. Numbers are returned
    ''' as operands too.
    ''' </summary>
    Private Function GetDistinctOperands(fromExpression As String) As List(Of String)
        Dim strChars As String()
        Dim lstResult As New List(Of String)
        Dim strBuildFormula As String = ""

        strBuildFormula = fromExpression
        strBuildFormula = Replace(strBuildFormula, "(", "|")
        strBuildFormula = Replace(strBuildFormula, ")", "|")

        For Each strOperator As String In mlstOperators
            strBuildFormula = Replace(strBuildFormula, strOperator, "|")
        Next

        strChars = Split(strBuildFormula, "|")

        For Each operand As String In strChars
            If Not String.IsNullOrEmpty(Trim(operand)) Then
                lstResult.Add(Trim(operand))
            End If
        Next

        Return lstResult.Distinct.ToList()

    End Function

    ''' <summary>
    ''' The structural pass runs only when the earlier checks found nothing, so a formula with a bad
    ''' name gets no MissingOperand or InvalidExpression report.
    ''' </summary>
    Public Function Parse(expression As String) As ParseResult
        Dim strCheckFormula As String
        Dim strChars As String()
        Dim lngOpenBracketCount As Long
        Dim lngCloseBracketCount As Long
        Dim parseResult As New ParseResult
        Dim lstValidOperands As New List(Of String)
        Dim lstOperators As New List(Of String)
        Dim strBuildFormula As String = ""
        Dim strLegalOperands As String()

        parseResult.Success = True

        lstOperators = mlstOperators
        strLegalOperands = mlstLegalOperands.ToArray()

        For Each legalOperand In strLegalOperands
            If legalOperand <> "" Then
                lstValidOperands.Add(legalOperand)
            End If
        Next

        strCheckFormula = expression
        strBuildFormula = strCheckFormula
        ' Spaces are removed first, so "Gross Sales" is checked as the single name "GrossSales".
        strBuildFormula = Replace(strCheckFormula, " ", "")

        ' Each count is the length lost when that bracket is removed. "((a)" has length 4 and
        ' drops to 2 and 3, giving 2 open and 1 close and MissingClosingBrackets with ErrorData
        ' "1". Only totals are compared, so ")a(" passes here.
        lngOpenBracketCount = strCheckFormula.Length - Replace(strCheckFormula, "(", "").Length
        lngCloseBracketCount = strCheckFormula.Length - Replace(strCheckFormula, ")", "").Length

        'Check: Missing Open Bracket
        If lngCloseBracketCount > lngOpenBracketCount Then
            parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.MissingOpeningBrackets, .ErrorData = CStr(lngCloseBracketCount - lngOpenBracketCount)})
            parseResult.Success = False
        End If

        'Check: Missing Closing Bracket
        If lngCloseBracketCount < lngOpenBracketCount Then
            parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.MissingClosingBrackets, .ErrorData = CStr(lngOpenBracketCount - lngCloseBracketCount)})
            parseResult.Success = False
        End If

        strBuildFormula = Replace(strBuildFormula, "(", "|")
        strBuildFormula = Replace(strBuildFormula, ")", "|")

        For Each strOperator As String In lstOperators
            strBuildFormula = Replace(strBuildFormula, strOperator, "|")
        Next

        Dim strCleanBuildFormula As String = ""
        Dim strCurrChar As String


        ' Keeps only ASCII letters, digits, '_' and the separator. Other characters are dropped
        ' here and reported later as InvalidCharacter, so "a.b" is checked here as the name "ab".
        If Not String.IsNullOrEmpty(strBuildFormula) Then
            For intIndex As Integer = 0 To strBuildFormula.Length - 1
                strCurrChar = strBuildFormula(intIndex)

                If Asc(strCurrChar) >= Asc("A") And Asc(strCurrChar) <= Asc("Z") Then
                    strCleanBuildFormula = strCleanBuildFormula + strCurrChar
                End If

                If Asc(strCurrChar) >= Asc("a") And Asc(strCurrChar) <= Asc("z") Then
                    strCleanBuildFormula = strCleanBuildFormula + strCurrChar
                End If

                If Asc(strCurrChar) >= Asc("0") And Asc(strCurrChar) <= Asc("9") Then
                    strCleanBuildFormula = strCleanBuildFormula + strCurrChar
                End If

                If (strCurrChar = "|") Or (strCurrChar = "_") Then
                    strCleanBuildFormula = strCleanBuildFormula + strCurrChar
                End If
            Next
            strBuildFormula = strCleanBuildFormula
        End If


        strChars = Split(strBuildFormula, "|")

        ' Numbers pass without lookup. With legal names Sales and Cost and operator '-', "Sales -
        ' Tax" yields Sales and Tax, and Tax is reported as InvalidOperand once per use.
        For Each strToCheck As String In strChars
            If (Trim(strToCheck) <> "") And Not IsNumeric(strToCheck) Then
                Dim validColumn = From strValidCol In lstValidOperands Where strValidCol = strToCheck

                If validColumn.Count = 0 Then
                    parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.InvalidOperand, .ErrorData = strToCheck})
                    parseResult.Success = False
                End If
            End If
        Next

        strBuildFormula = strCheckFormula
        strBuildFormula = Replace(strBuildFormula, " ", "")
        strBuildFormula = Replace(strBuildFormula, "(", "")
        strBuildFormula = Replace(strBuildFormula, ")", "")


        For Each strOperator As String In lstOperators
            strBuildFormula = Replace(strBuildFormula, strOperator, "")   'Second, replace all valid operators with nothing
        Next

        For intA As Integer = Asc("A") To Asc("Z")                 'Third, replace all valid characters with nothing
            strBuildFormula = Replace(strBuildFormula, Chr(intA), "")                'To verify whether they exist as Invalid characters
        Next

        For intA As Integer = Asc("a") To Asc("z")
            strBuildFormula = Replace(strBuildFormula, Chr(intA), "")
        Next

        For intA As Integer = Asc("0") To Asc("9")
            strBuildFormula = Replace(strBuildFormula, Chr(intA), "")
        Next

        strBuildFormula = Replace(strBuildFormula, "_", "")

        ' Each remaining character gives its own error, so "a$$b" reports '$' twice.
        If Not String.IsNullOrEmpty(strBuildFormula) Then
            For intA As Integer = 0 To strBuildFormula.Length - 1
                parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.InvalidCharacter, .ErrorData = CStr(strBuildFormula(intA))})
                parseResult.Success = False
            Next
        End If

        If parseResult.Success Then
            Dim validOperand As String = ""
            Dim bIdentifiedInvalidExpr = False
            Dim bNoGroupLeft = False
            Dim bIdentifiedMissingOperand = False

            strCheckFormula = "(" & expression & ")"                 'Secondly, enclose the whole formula in brackets.
            ' Each pass takes the last '(' and the first ')' after it, which is always an
            ' innermost pair, checks the text between them and replaces the pair with "expr". For
            ' "a*(b+c)", the form "(a*(b+c))" becomes "(a*expr)" and then "expr".
            While Not bNoGroupLeft
                Dim arrOpenBracketPos = GetCharPositions(strCheckFormula, CType("(", Char))
                Dim arrCloseBracketPos = GetCharPositions(strCheckFormula, CType(")", Char))

                If arrOpenBracketPos.Length > 0 Then
                    Dim lastOpenBracketPos As Integer = arrOpenBracketPos(arrOpenBracketPos.Length - 1)
                    Dim firstCloseBracketPos As Integer = arrCloseBracketPos.Where(Function(xpos) _
                                                                                        xpos > lastOpenBracketPos).DefaultIfEmpty(-1).Min(Function(xpos) _
                                                                                                        xpos)
                    ' A '(' with no ')' after it follows a ')' that came before its '('.
                    If firstCloseBracketPos < 0 Then Exit While

                    validOperand = strCheckFormula.Substring(lastOpenBracketPos + 1, firstCloseBracketPos - lastOpenBracketPos - 1)
                    validOperand = validOperand.Replace(" ", "")

                    ' An empty pair such as "()" is invalid, and the flag limits this to one
                    ' report however many groups are empty.
                    If String.IsNullOrEmpty(validOperand) Then
                        If Not bIdentifiedInvalidExpr Then
                            parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.InvalidExpression, .ErrorData = ""})
                            parseResult.Success = False
                            bIdentifiedInvalidExpr = True
                        End If

                    Else
                        ' A leading '-' is taken as a sign, so "-a" is checked as "a", while a
                        ' group holding only "-" is invalid.
                        If validOperand.Substring(0, 1) = "-" Then
                            If validOperand.Length > 1 Then
                                validOperand = validOperand.Substring(1)
                            Else
                                validOperand = ""
                                If Not bIdentifiedInvalidExpr Then
                                    parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.InvalidExpression, .ErrorData = ""})
                                    parseResult.Success = False
                                    bIdentifiedInvalidExpr = True
                                End If
                            End If
                        End If

                        ' An operator followed by '-' is folded into the operator, so "a*-b" is
                        ' checked as "a*b" instead of reporting a missing operand.
                        For Each strOperator As String In lstOperators
                            validOperand = validOperand.Replace(strOperator + "-", strOperator)
                        Next

                        For Each strOperator As String In lstOperators
                            validOperand = validOperand.Replace(strOperator, "|")
                        Next

                        ' An empty segment means an operator lacks an operand: "a+" splits into
                        ' "a" and "", giving MissingOperand, reported once per parse.
                        Dim validOperands As String() = Split(validOperand, "|")
                        Dim numMissingOperands = (From strOperand In validOperands
                                          Where strOperand = "").Select(Function(strOperand) strOperand).Count()

                        If (numMissingOperands > 0) AndAlso (bIdentifiedMissingOperand = False) Then
                            parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.MissingOperand, .ErrorData = ""})
                            parseResult.Success = False
                            bIdentifiedMissingOperand = True
                        End If
                    End If

                    ' Replacing the group with "expr" lets the enclosing group treat it as one
                    ' operand, and the loop ends once no '(' remains.
                    strCheckFormula = strCheckFormula.Substring(0, lastOpenBracketPos) & "expr" & strCheckFormula.Substring(firstCloseBracketPos + 1)
                Else
                    bNoGroupLeft = True
                End If
            End While

            ' Brackets in order collapse the whole expression into one group. A ')' before its
            ' '(' leaves text outside it, as in "a)+(b", which becomes "expr+expr".
            If strCheckFormula <> "expr" AndAlso Not bIdentifiedInvalidExpr Then
                parseResult.Errors.Add(New ParseError() With {.Type = ParseError.ErrorType.InvalidExpression, .ErrorData = ""})
                parseResult.Success = False
            End If
        End If
        Return parseResult
    End Function

End Class
