''' <summary>This class converts a given expression string containing nested
''' sub-strings bound by delimiters into an expression containing tokens
''' and a map of the token values to the original sub-string values
''' Requirements:
''' Strings that are to be replaced with tokens are those bound by single quotes
''' (formerly, shared with HTML) 
''' Strings that may appear in the original expression but must be left intact
''' have two single quotes appearing together (an escape). That is, if there should
''' appear any quote characters other than the outer boundary quotes they must be
''' doubled, so we add a parse through the string whereby this check is done]
''' </summary>
''' <remarks></remarks>
Public Class StringTokenizer

    Private mstrExpression As String
    Private mstrExpressionTokenized As String
    ''' <summary>
    ''' Pairs are appended in creation order. Restoring in reverse order below depends on that
    ''' order.
    ''' </summary>
    Private mlstTokenValueMap As New List(Of TokenActualValuePair)
    Private mstrStringDelimiter As String
    Private mstrStringEscapeSequence As String

    ''' <summary>Returns the map of tokens to the nested string values they replace</summary>
    ''' <returns>List of token and actual value pairs</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TokenActualValueMap() As List(Of TokenActualValuePair)
        Get
            Return mlstTokenValueMap
        End Get
    End Property

    ''' <summary>Gets the token for a given operand (if found)</summary>
    ''' <value>Operand that may be present (this case-sensitive) string must match</value>
    ''' <returns>Token used to replace the operand in the Tokenized expression
    ''' or empty string to signal that the operand was not found in the expression or 
    ''' its map of tokens to actual values</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property TokenForOperand(ByVal operand As String) As String
        Get
            ' Stored values keep their delimiters, so the operand must include them. Matching
            ' is exact and case-sensitive, and the first match wins.
            For Each pair As TokenActualValuePair In mlstTokenValueMap
                If pair.ActualValue = operand Then
                    Return pair.Token
                End If
            Next
            Return ""
        End Get
    End Property

    ''' <summary>Returns the expression with the nested strings replaced with tokens</summary>
    ''' <returns>Expression with nested strings replaced with tokens</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ExpressionTokenized() As String
        Get
            Return mstrExpressionTokenized
        End Get
    End Property

    ''' <summary>
    ''' Newest tokens are restored first, so a value that itself holds an earlier token is
    ''' expanded before that token is replaced. Text holding no tokens comes back unchanged.
    ''' </summary>
    Public Function GetUntokenizedExpressionFromExpressionUsingCurrentTokens(ByVal expressionUsingCurrentTokens As String) As String
        ' changed this to do the replacements in reverse order.
        Dim untokenizedExpression As String = expressionUsingCurrentTokens
        If mlstTokenValueMap.Count >= 1 Then
            For i As Long = Me.mlstTokenValueMap.Count - 1 To 0 Step -1
                Dim tokVal As TokenActualValuePair = mlstTokenValueMap.Item(i)
                untokenizedExpression = untokenizedExpression.Replace(tokVal.Token, tokVal.ActualValue)
            Next
        End If
        Return untokenizedExpression
    End Function


    ''' <summary>Constructor</summary>
    ''' <param name="expressionToTokenize">Expression that may contain nested single-quote
    ''' bound expressions</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal expressionToTokenize As String, ByVal StringDelimiter As String, ByVal StringEscapeSequence As String)
        mstrExpression = expressionToTokenize
        mstrStringDelimiter = StringDelimiter
        mstrStringEscapeSequence = StringEscapeSequence
        ' For a null or empty expression nothing is tokenized and ExpressionTokenized stays
        ' Nothing.
        If Not String.IsNullOrEmpty(expressionToTokenize) Then
            TokenizeExpressionStrings()
        End If
    End Sub


    ''' <summary>
    ''' Replaces nested Strings (defined by string delimiters) with tokens and stores the actual
    ''' nested Strings encountered in the ActualValueMap field keyed off token numbers
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TokenizeExpressionStrings()

        Dim strTmpExpression As String = mstrExpression
        Dim blnFinishedTokenizing As Boolean = False
        Dim intTokenCounter As Integer = 1
        Dim blnInValueDelimitedString As Boolean = False
        Dim strCurrentToken As String = ""
        Dim strCurrentValue As String = ""
        Dim strChar As String = ""
        mstrExpressionTokenized = mstrExpression

        Do While Not blnFinishedTokenizing
            strTmpExpression = mstrExpressionTokenized
            mstrExpressionTokenized = ""
            ' Assume this pass is the last. Any token made below clears the flag, so passes
            ' repeat over the tokenized text until one pass makes no token.
            blnFinishedTokenizing = True
            For i As Long = 0 To strTmpExpression.Length - 1
                strChar = strTmpExpression.Chars(i)

                If blnInValueDelimitedString Then
                    ' The escape is checked before the delimiter, so with delimiter ' and
                    ' escape '' a doubled quote stays in the value and does not close it. The
                    ' length test keeps Substring within bounds. The escape must be non-empty:
                    ' an empty one matches at every position and i never advances.
                    If (mstrStringEscapeSequence.Length + i <= strTmpExpression.Length _
                        AndAlso strTmpExpression.Substring(i, mstrStringEscapeSequence.Length) = mstrStringEscapeSequence) Then
                        strCurrentValue &= mstrStringEscapeSequence
                        ' Skips the rest of the escape; Next adds the final 1.
                        i += (mstrStringEscapeSequence.Length - 1)
                    Else
                        strCurrentValue &= strChar
                        If strChar = mstrStringDelimiter Then
                            blnInValueDelimitedString = False

                            strCurrentToken = ""
                            ' Token n holds n+5 Ø marks, e.g. the first is «ØØØØØØ» and the
                            ' second «ØØØØØØØ». The closing » keeps a shorter token from
                            ' matching inside a longer one.
                            For j As Integer = 1 To intTokenCounter + 5
                                strCurrentToken &= "Ø"
                            Next
                            strCurrentToken = "«" & strCurrentToken & "»"
                            ' The counter is not reset between passes, so tokens stay unique
                            ' across them.
                            intTokenCounter += 1

                            blnFinishedTokenizing = False

                            mlstTokenValueMap.Add(New TokenActualValuePair With {.Token = strCurrentToken, .ActualValue = strCurrentValue})
                            mstrExpressionTokenized &= strCurrentToken
                        End If
                    End If
                Else
                    ' The delimiter is compared with one character, so only a single-character
                    ' delimiter is recognised. The opening delimiter is kept in the value, and
                    ' the whole quoted run, quotes included, is replaced by its token.
                    If strChar = mstrStringDelimiter Then
                        blnInValueDelimitedString = True
                        strCurrentValue = strChar
                    Else
                        mstrExpressionTokenized &= strChar
                    End If
                End If
            Next
            ' A delimiter with no closing one is kept as text, and the next pass starts outside a
            ' string.
            If blnInValueDelimitedString Then
                mstrExpressionTokenized &= strCurrentValue
                blnInValueDelimitedString = False
            End If
        Loop
    End Sub


End Class
