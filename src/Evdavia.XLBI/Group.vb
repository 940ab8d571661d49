' Mirrors the column calculation logic for row groups. CalcGroup holds a group calculation and its
' display flags as XML attributes. It raises a Friend event before storing a new calculation and
' throws a GroupCalculationInvalidException built from grouped parse errors when the handler
' reports failure. CalcGroupParser builds an ExpressionParser whose operators are + - * / and
' whose operands are the allowed groups' IDs, and its default property maps a calculation back to
' those group objects. Unlike the column parser, groups are always referenced by ID.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization

#Region "CalcGroup"

Public Class CalcGroup

    Inherits RowGroupBase

#Region "BeforeSettingCalc_Parse"

    ''' <summary>
    ''' A handler assigns parseResult ByRef. Leaving it Nothing, or having no handler at all, lets
    ''' any value be stored without a check.
    ''' </summary>
    Friend Event BeforeSettingCalc_Parse(ByVal calc As String, ByRef parseResult As ExpressionParser.ParseResult)

#End Region

#Region "Private Declarations"

    Private mstrName As String
    ''' <summary>
    ''' Defaults to "calc" and is written as the type attribute, while the other fields start as
    ''' Nothing or False.
    ''' </summary>
    Private mstrType As String = "calc"
    Private mstrCalc As String
    Private mblnHandleDivByZero As Boolean
    Private mblnSwitchSign As Boolean
    Private mstrCustomDefaultNumberFormat As String

#End Region

#Region "Public Properties"

    <XmlAttribute("name")> _
    Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    <XmlAttribute("calc")> _
    Public Property Calculation() As String
        Get
            Return mstrCalc
        End Get
        Set(ByVal value As String)

            ' Stays Nothing unless a handler supplies a result; only a non-Nothing result that
            ' reports failure blocks the assignment.
            Dim lobjParseResult As ExpressionParser.ParseResult = Nothing
            RaiseEvent BeforeSettingCalc_Parse(value, lobjParseResult)

            If Not lobjParseResult Is Nothing Then
                'check if parse was successful
                If Not lobjParseResult.Success Then
                    Dim lstrParseErrors As String = ""
                    Dim lstrInvalidCharacters As String = ""
                    Dim lstrInvalidGroups As String = ""
                    Dim lstrInvalidCalculation As String = ""
                    Dim lstrMissingOpeningBracket As String = ""
                    Dim lstrMissingClosingBracket As String = ""

                    ' Invalid characters and invalid group IDs collect every occurrence into
                    ' comma-separated lists. The calculation and bracket sections keep only the
                    ' last error of their kind.
                    For Each lobjError As ExpressionParser.ParseError In lobjParseResult.Errors
                        If lobjError.Type = ExpressionParser.ParseError.ErrorType.InvalidCharacter Then
                            ' A comma is bracketed so it cannot be mistaken for the ", " that
                            ' separates items, giving for example "Invalid character(s) $, [,]".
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
                            ' Operand errors are reported as groups, so two unknown operands G9
                            ' and G10 give "Invalid group(s) G9, G10".
                            BuildParseErrorString(lstrInvalidGroups, "Invalid group(s) ", lobjError.ErrorData)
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

                    ' The five sections are always joined in this order with blank lines between
                    ' them, even when some sections are empty.
                    lstrParseErrors = lstrInvalidCalculation & vbCrLf & vbCrLf & _
                                                lstrInvalidCharacters & vbCrLf & vbCrLf & _
                                                lstrInvalidGroups & vbCrLf & vbCrLf & _
                                                lstrMissingOpeningBracket & vbCrLf & vbCrLf & _
                                                lstrMissingClosingBracket

                    ' Thrown before mstrCalc is assigned, so a rejected calculation leaves the
                    ' earlier one unchanged.
                    Throw New GroupCalculationInvalidException(lstrParseErrors)
                End If
            End If

            mstrCalc = value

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

    <XmlAttribute("switchsign")> _
    Public Property SwitchSign() As Boolean
        Get
            Return mblnSwitchSign
        End Get
        Set(ByVal value As Boolean)
            mblnSwitchSign = value
        End Set
    End Property

    <XmlAttribute("type")> _
    Public Property Type() As String
        Get
            Return mstrType
        End Get
        Set(ByVal value As String)
            mstrType = value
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

#End Region

#Region "BuildParseErrorString"

    ''' <summary>
    ''' On the first call for a section, the empty string triggers the prefix; each later call adds
    ''' ", " before the new item.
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

End Class

#End Region

#Region "CalcGroupParser"

Public Class CalcGroupParser

#Region "Private Declarations"

    ''' <summary>
    ''' Created in the constructor from the operators and the allowed group IDs; Parse and the
    ''' default property both go through it.
    ''' </summary>
    Private mobjExpressionParser As ExpressionParser
    Private mlstGroupsAllowed As List(Of RowGroupBase)

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Returns the allowed groups whose ID equals one of the strings the expression parser returns
    ''' for the calculation, in the order of the allowed list. Distinct then drops repeats that
    ''' arise when the allowed list holds the same group more than once.
    ''' </summary>
    Default Public ReadOnly Property DistinctGroupsInCalc(ByVal calc As String) As List(Of RowGroupBase)
        Get

            'store in a distiticed list as only one group obj needed for multiple use
            Dim lstTemp As New List(Of RowGroupBase)
            Dim lstParsedgroups As List(Of String) = mobjExpressionParser(calc)

            'parsed against all allowed groups
            For Each groupAllowed As RowGroupBase In mlstGroupsAllowed
                Dim lblnInList As Boolean = False
                For Each parsedgroup As String In lstParsedgroups
                    'match is found if group ID = parsed value
                    If groupAllowed.ID = parsedgroup Then
                        'group object in calc
                        lblnInList = True
                        Exit For
                    End If
                Next 'parsed group

                If lblnInList Then
                    lstTemp.Add(groupAllowed)
                End If

            Next 'allowed groups

            'disticted list needed as only one group used for known and unknown parsing
            Return (From group In lstTemp Select group).Distinct.ToList
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Each allowed group's ID becomes an operand alongside the four operators, so the operands the
    ''' parser recognises are exactly these IDs.
    ''' </summary>
    Public Sub New(ByVal groupsAllowed As List(Of RowGroupBase))

        Dim lstKnownValues As New List(Of String)
        Dim lstUnknownValues As New List(Of String)

        mlstGroupsAllowed = groupsAllowed

        'set known values
        lstKnownValues.Add("+")
        lstKnownValues.Add("-")
        lstKnownValues.Add("*")
        lstKnownValues.Add("/")

        'set unknown values
        For Each group As RowGroupBase In groupsAllowed
            lstUnknownValues.Add(group.ID)
        Next 'group

        'parse out the words
        mobjExpressionParser = New ExpressionParser(lstKnownValues, lstUnknownValues)

    End Sub

#End Region

#Region "Public methods"

#Region "Parse"

    ''' <summary>
    ''' Delegates to the expression parser built in the constructor. The returned ParseResult
    ''' carries the success flag and error list that CalcGroup's Calculation setter inspects.
    ''' </summary>
    Public Function Parse(ByVal groupCalculation As String) As ExpressionParser.ParseResult
        Return mobjExpressionParser.Parse(groupCalculation)
    End Function

#End Region

#End Region

End Class

#End Region
