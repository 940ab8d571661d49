Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

Public Class Variable
    Public Name As String                               'name of variable
    ''' <summary>
    ''' Set the calculation through Calc. Writing this public field directly leaves
    ''' CalcAsExcelFormula built from the old text, while Func and FuncArg1/2 re-parse the new
    ''' one.
    ''' </summary>
    Public mstrCalc As String
    Private mstrCalcAsExcelFormula As String    'if this is a FUNC(ARG1, ARG2) var, then calc will be always FUNC and results will be store in Func, ARG1 and ARG2 props
    Private mstrFuncType As String, mstrFuncArg1 As String, mstrFuncArg2 As String
    Public FinalCalc As String                      'calc of variable with other variables replaced by their calcs
    Public Sub New()

    End Sub

    Public Sub New(ByVal xelVariable As System.Xml.Linq.XElement)
        Me.Name = xelVariable.Attribute("name").Value

        ' Name must be assigned before Calc for the same reason. Both attributes are required,
        ' since a missing one makes Attribute return Nothing and .Value throws.
        Me.Calc = xelVariable.Attribute("value").Value
    End Sub

    Public ReadOnly Property Func() As String
        Get
            ' Each getter re-parses Calc only to refresh the mstrFunc fields and discards the
            ' formula it returns. The fields are written only when a function is recognised,
            ' so a plain calc leaves them as they were.
            GetVariableCalcAsExcelFormula(Me.Calc)
            Return mstrFuncType
        End Get
    End Property

    Public ReadOnly Property FuncArg1() As String
        Get
            GetVariableCalcAsExcelFormula(Me.Calc)
            Return mstrFuncArg1
        End Get
    End Property

    Public ReadOnly Property FuncArg2() As String
        Get
            GetVariableCalcAsExcelFormula(Me.Calc)
            Return mstrFuncArg2
        End Get
    End Property


    Public Property Calc() As String
        Get
            Return mstrCalc
        End Get
        Set(ByVal value As String)
            mstrCalc = value
            mstrCalcAsExcelFormula = Me.GetVariableCalcAsExcelFormula(mstrCalc)
        End Set
    End Property

    Public ReadOnly Property CalcAsExcelFormula() As String
        Get
            Return mstrCalcAsExcelFormula
        End Get
    End Property

    'this function take a variable calculation that could include our pseudo funstions SUM, VALUEOF, FIRSTVALUEOF, etc...
    'make put that in as an actual excel formula. It uses various mstrFuncArgX to store the "part" of the function calculation
    'inside the function brackets, e.g. if calc is SUM(...) then the ... part is arg1
    'it also uses mstrFuncType, to store whether it is sum, valueof, etc

    Private Function GetVariableCalcAsExcelFormula(ByVal calcText As String) As String
        Dim varParts() As String 'for variable calc that contains a WHERE clause, the LHS part will be in varParts(0) and WHERE conditions in varParts(1)
        Dim varCalcOriginalCaseParts() As String
        Dim arrConditions() As String 'parts of the where clause separated by AND
        Dim wherePart As String
        Dim calcNoWhere As String, calcFirstPart As String, calcAsExcelFormulae As String, thisCondition As String
        Dim strFunction As String
        Dim intParen As Int32
        Dim strFunctionArgs As String
        Dim blnHasWhere As Boolean
        Dim arrWhereConditions As List(Of WhereCondition)
        Dim calcTokens As StringTokenizer

        strFunction = ""
        calcFirstPart = ""

        strFunctionArgs = ""

        wherePart = ""
        thisCondition = ""
        blnHasWhere = False

        arrWhereConditions = New List(Of WhereCondition)

        'the calcs may contain ' with value in between, e.g. "BIGC LEVEL ID"='7'
        'which confuse the InStr and More command, so we need to tokenized at iting
        If Trim(calcText) = "" Then
            Return ""
        End If

        calcNoWhere = calcText

        ' The WHERE split, the function detection and the argument parsing below read the
        ' tokenized text, so a WHERE, AND or comma inside quotes is taken as text. The formula
        ' and the arguments get the quoted text back at the end.
        calcTokens = New StringTokenizer(calcNoWhere, "'", "''")

        calcNoWhere = calcTokens.ExpressionTokenized

        varCalcOriginalCaseParts = Split(calcNoWhere, "WHERE", , CompareMethod.Text)

        calcFirstPart = LTrim(varCalcOriginalCaseParts(0))
        ' wherePart is filled only when the text splits into exactly two parts around WHERE.
        If UBound(varCalcOriginalCaseParts) = 1 Then
            wherePart = Trim(varCalcOriginalCaseParts(1))
        End If

        'determine which function is used here
        If calcFirstPart.ToUpper Like "SUM(*" Then
            strFunction = "SUM"
        End If
        If calcFirstPart.ToUpper Like "VALUEOF(*" Then
            strFunction = "VALUEOF"
        End If
        If calcFirstPart.ToUpper Like "FIRSTVALUEOF(*" Then
            strFunction = "FIRSTVALUEOF"
        End If
        If calcFirstPart.ToUpper Like "MAX(*" Then
            strFunction = "MAX"
        End If
        If calcFirstPart.ToUpper Like "MIN(*" Then
            strFunction = "MIN"
        End If
        If calcFirstPart.ToUpper Like "MONTHADD(*" Then
            strFunction = "MONTHADD"
        End If
        If calcFirstPart.ToUpper Like "FORMATDATE(*" Then
            strFunction = "FORMATDATE"
        End If
        If calcFirstPart.ToUpper Like "FORMATYMDPERIOD(*" Then
            strFunction = "FORMATYMDPERIOD"
        End If
        If calcFirstPart.ToUpper Like "FORMATDMYPERIOD(*" Then
            strFunction = "FORMATDMYPERIOD"
        End If
        If calcFirstPart.ToUpper Like "CONVERT_INTYMDDATE_TODATE(*" Then
            strFunction = "CONVERT_INTYMDDATE_TODATE"
        End If
        If calcFirstPart.ToUpper Like "CONCAT(*" Then
            strFunction = "CONCAT"
        End If
        ' Unlike the other patterns, DISTINCTLIST needs a comma and must end exactly at ")",
        ' with no trailing spaces before a WHERE.
        If calcFirstPart.ToUpper Like "DISTINCTLIST(*,*)" Then
            strFunction = "DISTINCTLIST"
        End If

        If strFunction = "" Then
            ' Text that is not a recognised function comes back unchanged, with no quote
            ' conversion and no $$SOURCE handling here.
            Return calcText
        End If

        mstrFuncType = strFunction   'sum, valueof or firstvalueof

        calcFirstPart = Replace(calcFirstPart, strFunction & "(", "", , , CompareMethod.Text)
        ' Every closing bracket is removed, not only the last one, so arguments cannot carry
        ' brackets of their own outside quotes.
        calcFirstPart = Replace(calcFirstPart, ")", "", , , CompareMethod.Text)
        strFunctionArgs = calcFirstPart

        mstrFuncArg1 = strFunctionArgs

        If wherePart <> "" Then
            blnHasWhere = True
            wherePart = Replace(wherePart, "WHERE", "", , 1, CompareMethod.Text)
            wherePart = LTrim(wherePart)
            ' The split is case-sensitive and needs the spaces, so only " AND " in capitals
            ' separates conditions.
            arrConditions = Split(wherePart, " AND ", , CompareMethod.Binary)
            For Each thisCondition In arrConditions
                Dim condition1 As WhereCondition
                condition1 = New WhereCondition
                ' A new Structure leaves this list Nothing, so it is created for each
                ' condition.
                condition1.RHSEqOrInValues = New List(Of String)

                ' = is tested first, so a condition containing both = and IN is treated as an
                ' equality.
                If thisCondition Like "*=*" Then
                    condition1.Op = "="
                Else
                    If thisCondition.ToUpper Like "* IN *" Or thisCondition.ToUpper Like "* IN(*" Then
                        condition1.Op = "IN"
                    Else
                        Throw New System.Exception("Invalid operator for WHERE clause - can only use = or IN")
                    End If
                End If
                Dim condition1Parts() As String
                ' IN is split where it was found: after a space, in any case.
                Dim strOpText As String = If(condition1.Op = "IN", " IN", condition1.Op)
                condition1Parts = Split(thisCondition, strOpText, , CompareMethod.Text)
                condition1.LHSWhereCondColumn = condition1Parts(0)

                Dim rhscondvalue As String
                ' The RHS is found by removing "LHS & Op" rather than by taking
                ' condition1Parts(1), so a value that itself contains the operator, such as
                ' COL='a=b', keeps its text after the first =.
                rhscondvalue = Replace(thisCondition, condition1.LHSWhereCondColumn & strOpText, "", , , CompareMethod.Text)
                If condition1.Op = "=" Then
                    condition1.RHSEqOrInValues.Add(Trim(rhscondvalue))
                Else
                    If condition1.Op = "IN" Then
                        Dim inValues() As String
                        Dim aValue As String

                        rhscondvalue = Trim(rhscondvalue)
                        ' Drops the first "(" and the last character. For example ('A','B')
                        ' becomes 'A','B', and then the values 'A' and 'B'. Quoted values are
                        ' tokens here, so a comma inside quotes stays in its value.
                        rhscondvalue = Replace(rhscondvalue, "(", "", , 1, CompareMethod.Text)
                        rhscondvalue = Mid(rhscondvalue, 1, rhscondvalue.Length - 1)
                        inValues = Split(rhscondvalue, ",", , CompareMethod.Binary)
                        For Each aValue In inValues
                            aValue = Trim(aValue)
                            condition1.RHSEqOrInValues.Add(aValue)
                        Next
                    Else
                        Throw New Exception(condition1.Op & " operator for WHERE not implemented")
                    End If
                End If

                ' WhereCondition is a Structure, so Add stores a copy. All fields must be set
                ' before this line.
                arrWhereConditions.Add(condition1)

            Next
        End If

        'NEW - support for multiple where conditions with IN using SUMIFS
        'need to move this outside of where part if because for some cases (sum),
        'there may not be a where condition but still able to create sumifs
        If strFunction = "SUM" Then
            ' SUM without a WHERE clause keeps calcNoWhere as the tokenized full text, which
            ' is already an Excel SUM(...).
            If blnHasWhere Then
                calcNoWhere = ""
                ' Only the first condition's operator decides the form. With IN, every other
                ' condition is left out. With =, each condition contributes only its first
                ' value.
                If arrWhereConditions(0).Op = "IN" Then
                    'if multiple where conditions with IN
                    For Each inValue In arrWhereConditions(0).RHSEqOrInValues
                        If calcNoWhere <> "" Then
                            calcNoWhere = calcNoWhere & "+"
                        End If
                        ' For example SUM(X) WHERE C IN ('a','b') gives SUMIFS(X,C
                        ' ,'a')+SUMIFS(X,C ,'b'), one SUMIFS per listed value.
                        calcNoWhere = calcNoWhere & "SUMIFS(" & strFunctionArgs & "," & arrWhereConditions(0).LHSWhereCondColumn & "," & inValue & ")"
                    Next
                Else
                    calcNoWhere = "SUMIFS(" & strFunctionArgs
                    For Each eachcondition In arrWhereConditions
                        calcNoWhere = calcNoWhere & "," & eachcondition.LHSWhereCondColumn & "," & eachcondition.RHSEqOrInValues(0)
                    Next
                    calcNoWhere = calcNoWhere & ")"
                End If
            End If
        End If

        If strFunction = "VALUEOF" Then
            ' VALUEOF needs a WHERE clause; with none, arrWhereConditions(0) throws. MATCH
            ' type 0 is an exact match, so the first matching row wins.
            wherePart = arrWhereConditions(0).RHSEqOrInValues(0)
            calcNoWhere = "INDEX(" & strFunctionArgs & ", MATCH(" & wherePart & "," & arrWhereConditions(0).LHSWhereCondColumn & ",0))"
        End If

        If strFunction = "FIRSTVALUEOF" Then
            ' Row 2, column 1 is the first cell under the header. Evaluate reads the same cell
            ' directly, so keep the two in step.
            calcNoWhere = String.Format("INDEX({0}, 2, 1)", strFunctionArgs)
        End If

        If strFunction = "MAX" Then
            calcNoWhere = String.Format("MAX({0})", strFunctionArgs)
        End If

        If strFunction = "MIN" Then
            calcNoWhere = String.Format("MIN({0})", strFunctionArgs)
        End If


        If strFunction = "MONTHADD" Then
            'this is going to be difficult to do in inline excel formula without a userdefined VBA function
            'because none of the MID, YEAR, MONTH and DATE functions will accept a calc value as argument
            'so we have to do our own algorthim
            'for simplicity sakes, I am going to return the fnction as
            'DATE(YEAR(DATE) + 0 , MONTH(DATE) + 1 , DATE(YEAR(DATE) , MONTH(DATE) + 1,1) DAY)
            Dim intDateCommaPosn As Int32, dateCalc As String, nMonthsCalc As String
            Dim yearCalc As String
            Dim monthCalc As String
            Dim dayCalc As String

            ' Worked example: March plus 10 months gives MONTH+n = 13, so the year is YEAR +
            ' INT(12/12) = YEAR + 1, and the month is MOD(13,12) = 1, January. March minus 3
            ' gives 0, so the year is YEAR + INT(-1/12) = YEAR - 1 and the month is 0 + 12,
            ' December of the year before. INT rounds down, so March minus 15 gives -12 and
            ' YEAR + INT(-13/12) = YEAR - 2.
            yearCalc = "YEAR({0}) + INT((MONTH({0})+{1}-1)/12)"

            monthCalc = "MOD(MONTH({0})+{1}, 12) + IF(MOD(MONTH({0})+{1}, 12)=0,12,0)"
            ' Gives the last day of the target month, so a MONTHADD formula always lands on a
            ' month end whatever the source day. Any year divisible by 4 counts as a leap year
            ' for February.
            dayCalc = "INDEX({0},{1}) + IF(AND({1}=2,MOD({2},4)=0),1,0)"

            ' The arguments are split at the first comma. With no comma, InStr gives 0 and
            ' Left is called with -1, which throws.
            intDateCommaPosn = InStr(strFunctionArgs, ",")
            dateCalc = Left(strFunctionArgs, intDateCommaPosn - 1)
            nMonthsCalc = Mid(strFunctionArgs, intDateCommaPosn + 1)
            'DATE(YEAR(DATE) + 0 , MONTH(DATE) + 1 , DATE(YEAR(DATE) , MONTH(DATE) + 1,1) DAY))
            mstrFuncArg1 = dateCalc
            mstrFuncArg2 = nMonthsCalc

            yearCalc = String.Format(yearCalc, dateCalc, nMonthsCalc)
            monthCalc = String.Format(monthCalc, dateCalc, nMonthsCalc)
            ' This must stay after the year and month strings are formatted, because dayCalc
            ' embeds both of them.
            dayCalc = String.Format(dayCalc, "{31,28,31,30,31,30,31,31,30,31,30,31}", monthCalc, yearCalc)

            calcNoWhere = String.Format("DATE({0},{1},{2})", yearCalc, monthCalc, dayCalc)
        End If

        If strFunction = "FORMATDATE" Then
            Dim toReturn As String, intDateCommaPosn As Int32, dateCalc As String, dateFormatCalc As String

            intDateCommaPosn = InStr(strFunctionArgs, ",")
            dateCalc = Left(strFunctionArgs, intDateCommaPosn - 1)
            dateFormatCalc = Mid(strFunctionArgs, intDateCommaPosn + 1)

            'return the format as: TEXT(DATE(YEAR(DATE) + 0 , MONTH(DATE) + 1 , DATE(YEAR(DATE) , MONTH(DATE) + 1,1) DAY)),"MMMM YYYY")
            'Format is MONTHADD(.... , "MMMM YYYY"), we receive the parameters here as MONTHADD(.... " and then "MMMM YYYY"), quotation marks have been suppressed

            'save to return the function parts in the match form so that caller can access
            mstrFuncArg1 = dateCalc
            mstrFuncArg2 = dateFormatCalc

            calcNoWhere = "TEXT(" & dateCalc & ", " & dateFormatCalc & ")"
        End If

        If strFunction = "FORMATYMDPERIOD" Then
            Dim toReturn As String, intDateCommaPosn As Int32, dateCalc As String, dateFormatCalc As String

            intDateCommaPosn = InStr(strFunctionArgs, ",")
            dateCalc = Left(strFunctionArgs, intDateCommaPosn - 1)
            dateFormatCalc = Mid(strFunctionArgs, intDateCommaPosn + 1)

            'return the format as: TEXT(DATE(YEAR(DATE) + 0 , MONTH(DATE) + 1 , DATE(YEAR(DATE) , MONTH(DATE) + 1,1) DAY)),"MMMM YYYY")
            'Format is MONTHADD(.... , "MMMM YYYY"), we receive the parameters here as MONTHADD(.... " and then "MMMM YYYY"), quotation marks have been suppressed

            'save to return the function parts in the match form so that caller can access
            mstrFuncArg2 = dateFormatCalc

            ' The argument is read as yyyymmdd text: characters 1-4 are the year, 5-6 the
            ' month and 7-8 the day. DATE accepts the text pieces as numbers.
            dateCalc = "DATE(MID(" & dateCalc & ", 1, 4), MID(" & dateCalc & ", 5, 2), MID(" & dateCalc & ", 7, 2))"

            calcNoWhere = "TEXT(" & dateCalc & ", " & dateFormatCalc & ")"
        End If

        If strFunction = "CONVERT_INTYMDDATE_TODATE" Then
            Dim toReturn As String, intDateCommaPosn As Int32, dateCalc As String, dateFormatCalc As String

            calcNoWhere = "DATE(MID(" & strFunctionArgs & ", 1, 4), MID(" & strFunctionArgs & ", 5, 2), MID(" & strFunctionArgs & ", 7, 2))"
        End If


        If strFunction = "CONCAT" Then
            Dim intCommaPosn As Int32, firstArgCalc As String, secondArgCalc As String

            intCommaPosn = InStr(strFunctionArgs, ",")
            firstArgCalc = Left(strFunctionArgs, intCommaPosn - 1)
            secondArgCalc = Mid(strFunctionArgs, intCommaPosn + 1)
            mstrFuncArg1 = firstArgCalc
            mstrFuncArg2 = secondArgCalc

            ' Only the first comma splits, so any further arguments stay inside the second
            ' part.
            calcNoWhere = "CONCATENATE(" & firstArgCalc & ", " & secondArgCalc & ")"
        End If

        If strFunction = "DISTINCTLIST" Then
            'value here is the name of the list that will serve as the global list of unique values

            Dim intCommaPosn As Int32, rangeCalc As String, columnCalc As String

            intCommaPosn = InStr(strFunctionArgs, ",")
            rangeCalc = Left(strFunctionArgs, intCommaPosn - 1)
            columnCalc = Mid(strFunctionArgs, intCommaPosn + 1)
            mstrFuncArg1 = rangeCalc
            mstrFuncArg2 = columnCalc

            ' The formula is only a name built from the variable name as the renderer builds it,
            ' so @@GLOBAL_MY X gives XLGENIE_GLOBAL_MY_X. The range and column are kept in
            ' FuncArg1 and FuncArg2 for callers.
            calcNoWhere = SafeIDMaker.GetSafeID("XLGENIE_GLOBAL_" & Replace(Me.Name, "@@GLOBAL_", "", , , CompareMethod.Binary))
        End If


        calcNoWhere = calcTokens.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(calcNoWhere)
        'in case function levels are defined as excel formula within the function, ie double quotes in FORMATDATE (" formula "
        'as a value, we need to double it so that it wont end the excel formula prematurely
        calcNoWhere = calcNoWhere.Replace("""", """""")
        'date format (" dd mm yy ") contains 2 ' ' in a row which are also used to mark a calc that is literal, if formatting in
        'a calc, we need to suppress the first of the pair
        calcNoWhere = calcNoWhere.Replace("''", "&&SQUOT;;")
        calcNoWhere = calcNoWhere.Replace("'", """")
        calcNoWhere = calcNoWhere.Replace("&&SQUOT;;", "'")

        ' Arguments handed to callers lose every single quote, because Evaluate uses them as
        ' range addresses, variable names and month counts.
        mstrFuncArg1 = Replace(calcTokens.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(mstrFuncArg1), "'", "", , , CompareMethod.Binary)
        mstrFuncArg2 = Replace(calcTokens.GetUntokenizedExpressionFromExpressionUsingCurrentTokens(If(mstrFuncArg2, "")), "'", "", , , CompareMethod.Binary)

        Return calcNoWhere
    End Function

    Public Structure WhereCondition
        Public LHSWhereCondColumn As String
        Public Op As String
        Public RHSEqOrInValues As List(Of String)
    End Structure
End Class

'class that that responsible for evaluating a variable to its final excel formula
Public Class VariableEvaluator
    Private Const EVALUATOR_SHEET_NAME As String = "ALXLBIEVALUATION"
    Private Shared mlngTotalTicksSpentEvaluating As Int64
    Private Shared Sub CreateEvaluationSheetIfNotExist(ByVal workbook As Object)
        ' The sheet is created once per workbook and reused by every later evaluation.
        If Not modExcelUtilities.DoesSheetExist(workbook, EVALUATOR_SHEET_NAME, False) Then
            modExcelUtilities.CreateNewSheet(workbook, EVALUATOR_SHEET_NAME)
            modExcelUtilities.MakeSheetVeryHidden(workbook, EVALUATOR_SHEET_NAME)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first variable whose name matches exactly and case-sensitively, or Nothing
    ''' when none does.
    ''' </summary>
    Private Shared Function GetVariableByName(ByVal variableName As String, ByVal variableList As List(Of ReportVariable)) As ReportVariable

        For Each thisvar In variableList
            If thisvar.Name = variableName Then
                Return thisvar
            End If
        Next
        Return Nothing
    End Function

    'this function takes a variable and compute its final excel formula
    'in a sheet, write the calcs as excel formula, getting that formula in turn if the variable calc references 
    'another variables
    Public Shared Function Evaluate(ByVal workbook As Object, ByVal sourceSheetName As String, ByVal sourceVariable As ReportVariable, ByVal variableList As List(Of ReportVariable)) As String
        Dim c As Variable, vars As List(Of Variable), valuestr As String, templatevalue As VirtualCell
        vars = New List(Of Variable)
        Const EMPTY_VALUE As String = ""
        Dim ws As Object
        Dim testvariable As Variable, currentvariable As Variable, finalvalue As String
        Dim testVolRefCalc As String, etlRefCalc As String
        Dim strVolRefs As String
        Dim arrVolRefs As String(), volRef As String
        Dim strDescription As String
        Dim strCalcAsExcelFormula As String, strCalcToReturn As String
        Dim strProfileDef As String
        Dim strDateCalc As String
        Dim strCalcForExcel As String
        Dim arrProfiles As String() 'name of template files seperate by |
        Dim dtDYNFEDate As DateTime
        Dim strDateFilter As String
        Dim strDimFilters As String            'csv string of all dimension calcs as dimvarname=value
        Dim strDBDynFilterValue As String, strDBDynFilterColumn As String, strDynFilterValues As String
        Dim arrValues As String()
        Dim strFillSelection As String

        finalvalue = ""


        'write the current variable to the list also, easier to use routines like computing calcasexcelformula
        'which requires a list, the item in the list denotes the variable currently being computed
        c = New Variable
        ' Name is set before Calc because the Calc setter builds the formula at once, and
        ' DISTINCTLIST reads Me.Name while doing so.
        c.Name = sourceVariable.Name
        c.Calc = sourceVariable.Calculation

        For Each otherVariable In variableList
            testvariable = New Variable
            testvariable.Name = otherVariable.Name
            testvariable.Calc = otherVariable.Calculation
            vars.Add(testvariable)
        Next

        CreateEvaluationSheetIfNotExist(workbook)
        ws = workbook.Worksheets(EVALUATOR_SHEET_NAME)

        valuestr = ""


        If c.Name Like "@@CONST_*" Then
            'constant, value does not changed, it is special and it is the date for the date dimension
            valuestr = c.Calc
        Else
            Dim starttimeTicks As Long = Now.Ticks

            '@@XXXXX variables will be retrieved first and post into vars
            If c.Calc Like "@@*" Then
                ' A calc starting with @@ names another variable, and its evaluated value is
                ' used. The name must exist in variableList, or the recursive call gets
                ' Nothing and throws. An alias chain that loops back on itself recurses
                ' without end.
                valuestr = Evaluate(workbook, sourceSheetName, GetVariableByName(c.Calc, variableList), variableList)
            Else
                If UCase(c.Func) = "FIRSTVALUEOF" Then

                    ' Reads the value straight from the source sheet instead of writing a
                    ' formula. It takes the cell under the header of the range named after
                    ' $$SOURCE.
                    valuestr = workbook.Worksheets(sourceSheetName).Range(c.FuncArg1.Replace("$$SOURCE.", "")).Cells(2, 1).Value
                Else
                    If UCase(c.Func) = "MONTHADD" Then
                        Dim srcDateString As String, srcDateDate As Date
                        '@@XZXXXX variables are values just like firstrow sources
                        srcDateString = Evaluate(workbook, sourceSheetName, GetVariableByName(c.FuncArg1, variableList), variableList)
                        Try
                            'may be the date value saved in OA (days past 12/30/1899, ie number value)
                            If IsNumeric(srcDateString) Then
                                srcDateDate = DateTime.FromOADate(srcDateString)
                            Else
                                'if it cannot be converted to int, it may be in a date format, that starts with words like 01 April 2000
                                srcDateDate = CDate(srcDateString)
                            End If
                        Catch ex As Exception
                            ' Any conversion failure falls back to this date instead of
                            ' raising an error.
                            srcDateDate = CDate("01 January 1900")
                        End Try
                        ' The month count must convert with CLng. The Date result becomes text
                        ' when assigned to the String.
                        valuestr = DateAdd(DateInterval.Month, CLng(c.FuncArg2), srcDateDate)

                    Else
                        If UCase(c.Func) = "FORMATDATE" Then

                            Dim srcDateString As String, srcDateDate As Date
                            'as for MONTHADD, FORMATDATE's first parameter is really a formula, but it may be a source data column which is a date
                            'we need to evaluate it and take it to be a value then format it

                            srcDateString = Evaluate(workbook, sourceSheetName, GetVariableByName(c.FuncArg1, variableList), variableList)
                            Try
                                'may be the date value saved in OA (days past 12/30/1899, ie number value)
                                If IsNumeric(srcDateString) Then
                                    srcDateDate = DateTime.FromOADate(srcDateString)
                                Else
                                    'if it cannot be converted to int, it may be in a date format, that starts with words like 01 April 2000
                                    srcDateDate = CDate(srcDateString)
                                End If
                            Catch ex As Exception
                                srcDateDate = CDate("01 January 1900")
                            End Try
                            valuestr = Format(srcDateDate, c.FuncArg2.Replace("""", ""))
                        Else
                            ' Every other recognised function is computed by Excel. Cell A1 is
                            ' overwritten on each call and read back straight away, so nested
                            ' calls can share it.
                            ws.Cells(1, 1).Formula = "=" & GetVariableExcelFormula(sourceSheetName, c, vars)
                            valuestr = ws.Cells(1, 1).Value
                        End If
                    End If
                End If
            End If

            Dim ticksFinish As Long = Now.Ticks  'Time in ticks Int64
            ' The total is in ticks of 100 nanoseconds, is Shared across all calls, and
            ' nothing in this class resets it.
            mlngTotalTicksSpentEvaluating = mlngTotalTicksSpentEvaluating + (ticksFinish - starttimeTicks)
        End If

        Dim tsTotalMS As TimeSpan 'time span

        ' TimeSpan(Int64) takes ticks, which matches the unit stored above.
        tsTotalMS = New TimeSpan(mlngTotalTicksSpentEvaluating)
        finalvalue = c.Name & vbTab & tsTotalMS.TotalSeconds & "." & tsTotalMS.TotalMilliseconds & vbNewLine

        Return valuestr
    End Function

    'this function takes a variable evaluates its excel formula, getting the final excel formula of variables
    'if that variable calcs references other variables.
    Public Shared Function GetVariableExcelFormula(ByVal sourceSheetName As String, ByVal targetVariable As Variable, ByVal variableList As List(Of Variable)) As String
        Dim variableFormula As String, blnIsOpNumeric As Boolean
        variableFormula = targetVariable.CalcAsExcelFormula

        'need to add a new property on the variable to calculate the calc but the other variables replaced by their calcs
        'we reverse the list so that we can get the calc of inner variables first and 
        'progressively replace calc within that calc as we move up to the variable that we want
        variableList.Reverse()
        For Each inner In variableList
            inner.FinalCalc = inner.CalcAsExcelFormula
            For Each outer In variableList
                If outer.Name <> inner.Name Then
                    inner.FinalCalc = Replace(inner.FinalCalc, outer.Name, outer.CalcAsExcelFormula)
                End If
            Next
        Next

        'bring the substitution to the top calc level, so we go into an other loop and substitute the calc into its own finalcalc
        For Each outer In variableList
            outer.FinalCalc = Replace(outer.FinalCalc, outer.Name, outer.CalcAsExcelFormula)
        Next

        'replace each referenced variable name in the formula with its final calc
        For Each v In variableList
            ' Replace works on raw text, so a variable name that occurs inside a longer name
            ' or other text is substituted there too.
            variableFormula = Replace(variableFormula, v.Name, v.FinalCalc)
        Next

        'source references must be substituted with the actual sheet name
        variableFormula = Replace(variableFormula, "$$SOURCE.", sourceSheetName & "!")
        variableFormula = Replace(variableFormula, "$$SOURCECURRENTROW.", sourceSheetName & "!")
        ' Restores the caller's list order. The earlier Reverse changed it in place, so the
        ' two calls must stay paired.
        variableList.Reverse()

        Return variableFormula

    End Function

End Class

''' <summary>
''' The attribute names fix the XML format, and renaming them breaks reading of existing files.
''' </summary>
Public Class VirtualCell
    <XmlAttribute("columnname")> Public Property ColumnName() As String
    <XmlAttribute("value")> Public Property Value() As String
    <XmlAttribute("valuecalc")> Public Property ValueCalc() As String
End Class
