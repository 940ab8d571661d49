' Validates and stores arithmetic calculations over report columns. CalcColumn keeps a calculation
' string and its formatting flags as XML attributes. Before it stores a new calculation, it raises
' a Friend event so code in the assembly can hand back a parse result, and a failed result becomes
' a grouped error message that is thrown. ColumnCalculationParser builds an ExpressionParser whose
' operators are + - * / and whose operands are the allowed columns' IDs, aliases or names,
' depending on the chosen mode. Its default property maps a calculation back to the allowed column
' objects it mentions. GetAllDataColumnsForCalc follows calc columns recursively down to the
' distinct static columns beneath them.
#Region "Imports"

Imports System.ComponentModel
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization

#End Region

#Region "CalcColumn"

Public Class CalcColumn

    Inherits ColumnBase

#Region "BeforeSettingCalc_Parse"

    ''' <summary>
    ''' Raised by the Calculation setter before the value is stored, and a handler fills parseResult
    ''' ByRef. If no handler is attached, or the handler leaves parseResult as Nothing, the value is
    ''' stored without any check.
    ''' </summary>
    Friend Event BeforeSettingCalc_Parse(ByVal calc As String, ByRef parseResult As ExpressionParser.ParseResult)

#End Region

#Region "Private Declarations"

    Private mstrCalculation As String
    Private mblnHandleDivByZero As Boolean
    Private mblnIsVariance As Boolean
    Private mstrCustomDefaultNumberFormat As String

#End Region

#Region "Constructor"

    Friend Sub New()

    End Sub

#End Region

#Region "BuildParseErrorString"

    ''' <summary>
    ''' Appends one item to a comma-separated error section. The first item gets the fixed prefix
    ''' and later ones get a ", " separator, so two calls with prefix "Invalid column(s) " and items
    ''' X then Y give "Invalid column(s) X, Y".
    ''' </summary>
    Private Sub BuildParseErrorString(ByRef errorString As String, _
                                                         ByVal fixedBeginChunk As String, _
                                                         ByVal errorChunkToAdd As String)
        If errorString = "" Then
            errorString = fixedBeginChunk
        Else
            errorString = errorString & ", "
        End If

        errorString = errorString & errorChunkToAdd
    End Sub

#End Region

#Region "Public Properties"

    <XmlAttribute("calc")> _
    Public Property Calculation() As String
        Get
            Return mstrCalculation
        End Get
        Set(ByVal value As String)

            ' Starts as Nothing so that a missing or silent handler can be told apart from a real
            ' parse result below.
            Dim lobjParseResult As ExpressionParser.ParseResult = Nothing
            RaiseEvent BeforeSettingCalc_Parse(value, lobjParseResult)

            If Not lobjParseResult Is Nothing Then
                'check if parse was successful
                If Not lobjParseResult.Success Then
                    Dim lstrParseErrors As String = ""
                    Dim lstrInvalidCharacters As String = ""
                    Dim lstrInvalidColumns As String = ""
                    Dim lstrInvalidCalculation As String = ""
                    Dim lstrMissingOpeningBracket As String = ""
                    Dim lstrMissingClosingBracket As String = ""

                    ' Errors are sorted into sections. Invalid characters and invalid operands
                    ' collect every occurrence, while the calculation and bracket sections are
                    ' overwritten, so only the last error of each of those kinds is reported.
                    For Each lobjError As ExpressionParser.ParseError In lobjParseResult.Errors
                        If lobjError.Type = ExpressionParser.ParseError.ErrorType.InvalidCharacter Then
                            ' A comma is wrapped in brackets because items in the section are
                            ' already separated by ", ", so a bare comma would read as a
                            ' separator. For example, the characters $ then , give "Invalid
                            ' character(s) $, [,]".
                            If lobjError.ErrorData = "," Then
                                BuildParseErrorString(lstrInvalidCharacters, _
                                                                      "Invalid character(s) ", _
                                                                      "[" & lobjError.ErrorData & "]")
                            Else
                                BuildParseErrorString(lstrInvalidCharacters, _
                                                                      "Invalid character(s) ", _
                                                                      lobjError.ErrorData)
                            End If
                        End If

                        If lobjError.Type = ExpressionParser.ParseError.ErrorType.InvalidOperand Then
                            BuildParseErrorString(lstrInvalidColumns, "Invalid column(s) ", lobjError.ErrorData)
                        End If

                        If lobjError.Type = ExpressionParser.ParseError.ErrorType.MissingOperand Or _
                            lobjError.Type = ExpressionParser.ParseError.ErrorType.InvalidExpression Then
                            lstrInvalidCalculation = "Invalid calculation"
                        End If

                        If lobjError.Type = ExpressionParser.ParseError.ErrorType.MissingClosingBrackets Then
                            lstrMissingClosingBracket = "Missing " & lobjError.ErrorData & " closing bracket(s)"
                        End If

                        If lobjError.Type = ExpressionParser.ParseError.ErrorType.MissingOpeningBrackets Then
                            lstrMissingOpeningBracket = "Missing " & lobjError.ErrorData & " opening bracket(s)"
                        End If

                    Next 'error

                    ' Sections are always joined in this fixed order with a blank line between
                    ' each pair, empty sections included, so the message can contain runs of empty
                    ' lines.
                    lstrParseErrors = lstrInvalidCalculation & vbCrLf & vbCrLf & _
                                                lstrInvalidCharacters & vbCrLf & vbCrLf & _
                                                lstrInvalidColumns & vbCrLf & vbCrLf & _
                                                lstrMissingOpeningBracket & vbCrLf & vbCrLf & _
                                                lstrMissingClosingBracket

                    ' Throwing before the assignment leaves the previous calculation in place when
                    ' the new one fails to parse.
                    Throw New ColumnCalculationInvalidException(lstrParseErrors)
                End If
            End If

            mstrCalculation = value

        End Set
    End Property

    <XmlAttribute("handledivbyzero")> _
    Public Property HandleDivByZero() As Boolean
        Get
            Return mblnHandleDivByZero
        End Get
        Set(ByVal value As Boolean)
            mblnHandleDivByZero = value
        End Set
    End Property

    <XmlAttribute("customdefaultnumberformat")> _
    Public Property CustomDefaultNumberFormat() As String
        Get
            Return mstrCustomDefaultNumberFormat
        End Get
        Set(ByVal value As String)
            mstrCustomDefaultNumberFormat = value
        End Set
    End Property

    <XmlAttribute("isvariance")> _
    Public Property IsVariance() As Boolean
        Get
            Return mblnIsVariance
        End Get
        Set(ByVal value As Boolean)
            mblnIsVariance = value
        End Set
    End Property

#End Region

End Class

#End Region

#Region "ColumnCalculationParser"

Public Class ColumnCalculationParser

#Region "Private Declarations"

    ''' <summary>
    ''' Built once in the constructor from the operator list and the allowed operand strings; both
    ''' Parse and the default property delegate to it.
    ''' </summary>
    Private mobjExpressionParser As ExpressionParser
    Private mlstColumnsAllowed As List(Of ColumnBase)
    ''' <summary>
    ''' Fixed at construction and used both to pick the operand strings and to match parsed strings
    ''' back to columns, which keeps the two consistent.
    ''' </summary>
    Private mColumnPropertyUsedInCalc As ColumnPropertyUsedInCalc

#End Region

#Region "GetAllDataColumnsForCalc"

    ''' <summary>
    ''' Resolves a calculation to the static columns it depends on in the end. Static columns are
    ''' taken directly, and calc columns are expanded by parsing their own Calculation with this
    ''' same parser and allowed list. The combined list is then deduplicated by Name. For "A + C",
    ''' where C is a calc column with "A * B", the raw list is A, A, B and the result is A, B.
    ''' </summary>
    Public Function GetAllDataColumnsForCalc(ByVal calc As String)
        Dim lstStaticColumnsRaw As New List(Of StaticColumn)
        Dim lstStaticColumnsClean As New List(Of StaticColumn)
        Dim lstColumnsInCalc As List(Of ColumnBase)
        ' Uses this class's default property to get the allowed column objects named in the
        ' calculation.
        lstColumnsInCalc = Me(calc)

        'get static columns
        For Each column As ColumnBase In lstColumnsInCalc

            'if column is a static column add it to list
            If TypeOf column Is StaticColumn Then
                lstStaticColumnsRaw.Add(column)
            End If

            'if column is a calc column get all static columns based on the calculation
            'of the calc column
            If TypeOf column Is CalcColumn Then
                lstStaticColumnsRaw.AddRange(GetAllDataColumnsForCalc(DirectCast(column, CalcColumn).Calculation))
            End If

        Next 'column

        'remove the duplicate static columns
        For Each StaticColumn As StaticColumn In lstStaticColumnsRaw
            Dim lblnColumnFound As Boolean = False
            For Each StaticColumn2 As StaticColumn In lstStaticColumnsClean
                If StaticColumn2.Name = StaticColumn.Name Then
                    lblnColumnFound = True
                    Exit For
                End If
            Next 'static column
            If Not lblnColumnFound Then
                lstStaticColumnsClean.Add(StaticColumn)
            End If
        Next 'static column

        Return lstStaticColumnsClean
    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns every allowed column whose ID, alias or name, as selected by the constructor's mode,
    ''' equals one of the strings the expression parser returns for the calculation. The result
    ''' follows the order of the allowed list, not the order of the calculation.
    ''' </summary>
    Default Public ReadOnly Property DistinctColumnsInCalc(ByVal calc As String) As List(Of ColumnBase)
        Get

            'store in a distiticed list as only one column obj needed for multiple use
            Dim lstTemp As New List(Of ColumnBase)
            Dim lstParsedColumns As List(Of String) = mobjExpressionParser(calc)

            'parsed against all allowed columns
            For Each columnAllowed As ColumnBase In mlstColumnsAllowed
                Dim lblnInList As Boolean = False
                ' Each test checks the mode first, so only the comparison for
                ' mColumnPropertyUsedInCalc can succeed, and the inner loop stops at the first
                ' match for this column.
                For Each parsedColumn As String In lstParsedColumns
                    'match is found if column object property = 
                    If mColumnPropertyUsedInCalc = ColumnPropertyUsedInCalc.ColumnAlias AndAlso columnAllowed.AliasName = parsedColumn Then
                        'column object in calc
                        lblnInList = True
                        Exit For
                    End If
                    If mColumnPropertyUsedInCalc = ColumnPropertyUsedInCalc.ColumnName AndAlso columnAllowed.Name = parsedColumn Then
                        'column object in calc
                        lblnInList = True
                        Exit For
                    End If
                    If mColumnPropertyUsedInCalc = ColumnPropertyUsedInCalc.ID AndAlso columnAllowed.ID = parsedColumn Then
                        'column object in calc
                        lblnInList = True
                        Exit For
                    End If
                Next 'parsed column

                If lblnInList Then
                    lstTemp.Add(columnAllowed)
                End If

            Next 'allowed column

            'disticted list needed as only one column used for known and unknown parsing
            Return (From column In lstTemp Select column).Distinct.ToList
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The mode chosen here decides both which column property becomes a parser operand and which
    ''' property the default property compares against.
    ''' </summary>
    Public Sub New(ByVal columnsAllowed As List(Of ColumnBase), _
                           ByVal columnPropertyUsedInCalc As ColumnPropertyUsedInCalc)

        Dim lstKnownValues As New List(Of String)
        Dim lstUnknownValues As New List(Of String)

        mlstColumnsAllowed = columnsAllowed

        mColumnPropertyUsedInCalc = columnPropertyUsedInCalc

        'set known values
        lstKnownValues.Add("+")
        lstKnownValues.Add("-")
        lstKnownValues.Add("*")
        lstKnownValues.Add("/")

        'set unknown values
        For Each column As ColumnBase In columnsAllowed
            'ID
            If columnPropertyUsedInCalc = ColumnPropertyUsedInCalc.ID Then
                ' Adds one operand string per allowed column. A mode value outside the enum adds
                ' none, so the parser gets only the four operators.
                lstUnknownValues.Add(column.ID)
            ElseIf columnPropertyUsedInCalc = ColumnPropertyUsedInCalc.ColumnAlias Then
                'add column Aliases
                lstUnknownValues.Add(column.AliasName)
            ElseIf columnPropertyUsedInCalc = ColumnPropertyUsedInCalc.ColumnName Then
                lstUnknownValues.Add(column.Name)
            End If
        Next 'column

        'parse out the words
        mobjExpressionParser = New ExpressionParser(lstKnownValues, lstUnknownValues)

    End Sub

#End Region

#Region "Public methods"

#Region "Parse"

    ''' <summary>
    ''' Returns the full ParseResult with its success flag and error list, the same type that
    ''' CalcColumn's BeforeSettingCalc_Parse event passes back by reference.
    ''' </summary>
    Public Function Parse(ByVal columnCalculation As String) As ExpressionParser.ParseResult
        Return mobjExpressionParser.Parse(columnCalculation)
    End Function

#End Region

#End Region

#Region "ColumnPropertyUsedInCalc"

    ''' <summary>
    ''' Values start at 1, so an unset variable of this type, which is 0, matches none of the three
    ''' modes.
    ''' </summary>
    Public Enum ColumnPropertyUsedInCalc
        ID = 1
        ColumnAlias = 2
        ColumnName = 3
    End Enum

#End Region

End Class

#End Region
