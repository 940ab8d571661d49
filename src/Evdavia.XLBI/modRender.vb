' Writes report settings and cell formatting into a workbook that is reached only through
' late-bound Object calls, so a wrong member name or a bad value fails at run time rather than at
' compile time. SetCurrentPeriod and SetUpGlobalNamedRangeReportVariables both store their results
' as workbook-level names holding constant formulas, so worksheet formulas can refer to them.
' RenderDisplayStyle selects a range and then styles the application's Selection, using the two
' private lookups to turn border words into Excel constants. The name-existence helpers guard the
' global-variable setup, and IsValidGenieWorksheet checks a sheet for two required names.
Imports System.Globalization

Module modRender

    ' Set the current period.
    Public Sub SetCurrentPeriod(ByRef TheBook As Object, ByVal currentPeriod As Integer)
        ' The name is updated in place first; if that throws, most likely because the name does
        ' not exist yet, the Catch adds it. For example, period 3 gives the R1C1 formula "=3". Any
        ' other failure also falls through to Add.
        Try
            ' Set a Genie reserved global variable in the workbook, to
            ' allow variable calculations based on current period. So, if
            ' setting different report start/end dates, you can simply reference
            ' these generic globals. These are useful to set in advance - say
            ' in the report template. Whichever Month End you set then, will be
            ' my current month, without me having to change anything!
            TheBook.Names("XLGENIE_GLOBAL_CURRENT_PERIOD").RefersToR1C1 = "=" & currentPeriod.ToString
        Catch ex As Exception
            ' its OK. We just create the named range.
            TheBook.Names.Add(Name:="XLGENIE_GLOBAL_CURRENT_PERIOD", RefersToR1C1:="=" & currentPeriod.ToString)
        End Try
    End Sub

    Public Sub RenderDisplayStyle(ByVal theBook As Object, ByVal rngToStyle As Object, ByVal displayStyle As StyleInfo)
        ' Every later step styles theBook.Parent.Selection rather than rngToStyle, so this Select
        ' must succeed first. Excel raises an error when selecting a range on a sheet that is not
        ' active, so the range's sheet has to be active. Each property below is applied only when
        ' its StyleInfo text is non-empty.
        rngToStyle.Select()

        If displayStyle.Format <> "" Then
            theBook.Parent.Selection.NumberFormat = displayStyle.Format
        End If

        If displayStyle.Width <> "" Then
            theBook.Parent.Selection.ColumnWidth = displayStyle.Width
        End If

        If displayStyle.BackColor <> "" Then
            ' A numeric BackColor is not a colour but a TintAndShade amount, which Excel accepts
            ' from -1 to 1, applied to the Light2 theme colour. Version "12.0" gives 12 through
            ' CLng. On older versions only the solid pattern is set.
            If IsNumeric(displayStyle.BackColor) Then
                theBook.Parent.Selection.Interior.Pattern = xlSolid
                theBook.Parent.Selection.Interior.PatternColorIndex = xlAutomatic
                If CLng(theBook.Application.Version) >= 12 Then
                    theBook.Parent.Selection.Interior.ThemeColor = xlThemeColorLight2
                    theBook.Parent.Selection.Interior.PatternTintAndShade = 0
                    theBook.Parent.Selection.Interior.TintAndShade = CDbl(displayStyle.BackColor)
                End If
            ElseIf Left(Trim(displayStyle.BackColor), 1) = "#" And Len(Trim(displayStyle.BackColor)) = 7 Then

                ' Looks like a Hex Color
                Dim hexColor As String = Right(Trim(displayStyle.BackColor), 6)

                ' For example, "#1F497D" splits into 1F, 49 and 7D, which parse as hex to 31, 73
                ' and 125 and give RGB(31, 73, 125).
                Dim hexRed As String = hexColor(0) & hexColor(1)
                Dim hexGreen As String = hexColor(2) & hexColor(3)
                Dim hexBlue As String = hexColor(4) & hexColor(5)

                ' An exact "#FFFFFF" leaves the existing fill untouched. For any other colour, the
                ' tint is then reset to 0 so that a tint applied earlier does not lighten or
                ' darken the new colour.
                If displayStyle.BackColor <> "#FFFFFF" Then
                    theBook.Parent.Selection.Interior.Color = RGB(Short.Parse(hexRed, NumberStyles.AllowHexSpecifier), Short.Parse(hexGreen, NumberStyles.AllowHexSpecifier), Short.Parse(hexBlue, NumberStyles.AllowHexSpecifier))
                    If CLng(theBook.Application.Version) >= 12 Then
                        theBook.Parent.Selection.Interior.TintAndShade = 0
                    End If
                End If
            End If

        End If

        If displayStyle.Font <> "" Then
            ' Font takes the form "Name:Arial;Size:10;FontStyle:Bold". Parts without a colon and
            ' unknown keys are skipped. The key is trimmed but the value is not, and only the text
            ' between the first and second colon is kept as the value.
            Dim fontParts() As String = Split(displayStyle.Font, ";")
            For Each fontPart In fontParts
                If InStr(fontPart, ":") > 0 Then
                    Dim keyName As String = Trim(Split(fontPart, ":")(0))
                    Dim keyValue As String = Split(fontPart, ":")(1)
                    Select Case keyName.ToUpper
                        Case "NAME"
                            Try
                                ' CallByName with CallType.Let sets the property by name on the
                                ' late-bound Font object. A name Excel rejects triggers a message
                                ' box and a fallback to Arial.
                                CallByName(theBook.Parent.Selection.Font, "Name", CallType.Let, keyValue)
                            Catch ex As Exception
                                MsgBox("Excel has a problem recognising the font " & keyValue & vbCrLf & "Defaulting to Arial")
                                CallByName(theBook.Parent.Selection.Font, "Name", CallType.Let, "Arial")
                            End Try
                        Case "SIZE"
                            CallByName(theBook.Parent.Selection.Font, "Size", CallType.Let, keyValue)
                        Case "FONTSTYLE"
                            CallByName(theBook.Parent.Selection.Font, "FontStyle", CallType.Let, keyValue)
                    End Select
                End If
            Next
        End If

        If displayStyle.Border <> "" Then
            ' Border uses the same "Key:Value;Key:Value" form, such as
            ' "TopWeight:Thick;BottomLineStyle:Dash". Each edge's weight and line style are set
            ' independently.
            Dim borderParts() As String = Split(displayStyle.Border, ";")
            For Each borderPart In borderParts

                If InStr(borderPart, ":") > 0 Then
                    Dim keyName As String = Trim(Split(borderPart, ":")(0))
                    Dim keyValue As String = Split(borderPart, ":")(1)
                    Select Case keyName.ToUpper
                        Case "TOPWEIGHT"
                            ' A weight of NONE is skipped entirely rather than mapped, whereas a
                            ' line style of NONE is mapped to xlNone, which removes the edge.
                            If keyValue.ToUpper = "NONE" Then Continue For
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeTop), "Weight", CallType.Let, GetXLBorderlineWeight(keyValue))
                        Case "BOTTOMWEIGHT"
                            If keyValue.ToUpper = "NONE" Then Continue For
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeBottom), "Weight", CallType.Let, GetXLBorderlineWeight(keyValue))
                        Case "LEFTWEIGHT"
                            If keyValue.ToUpper = "NONE" Then Continue For
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeLeft), "Weight", CallType.Let, GetXLBorderlineWeight(keyValue))
                        Case "RIGHTWEIGHT"
                            If keyValue.ToUpper = "NONE" Then Continue For
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeRight), "Weight", CallType.Let, GetXLBorderlineWeight(keyValue))
                        Case "TOPLINESTYLE"
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeTop), "LineStyle", CallType.Let, GetXLBorderlineStyle(keyValue))
                        Case "BOTTOMLINESTYLE"
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeBottom), "LineStyle", CallType.Let, GetXLBorderlineStyle(keyValue))
                        Case "LEFTLINESTYLE"
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeLeft), "LineStyle", CallType.Let, GetXLBorderlineStyle(keyValue))
                        Case "RIGHTLINESTYLE"
                            CallByName(theBook.Parent.Selection.Borders(xlEdgeRight), "LineStyle", CallType.Let, GetXLBorderlineStyle(keyValue))
                    End Select
                End If
            Next
        End If

        If displayStyle.HAlign <> "" Then
            ' Both CENTER and CENTRE map to xlCenter. Any other value leaves the alignment as it
            ' was; the same rule applies to VAlign below.
            Select Case displayStyle.HAlign.ToUpper
                Case "LEFT"
                    theBook.Parent.Selection.HorizontalAlignment = xlLeft
                Case "RIGHT"
                    theBook.Parent.Selection.HorizontalAlignment = xlRight
                Case "CENTER"
                    theBook.Parent.Selection.HorizontalAlignment = xlCenter
                Case "CENTRE"
                    theBook.Parent.Selection.HorizontalAlignment = xlCenter
            End Select
        End If

        If displayStyle.VAlign <> "" Then
            Select Case displayStyle.VAlign.ToUpper
                Case "TOP"
                    theBook.Parent.Selection.VerticalAlignment = xlTop
                Case "BOTTOM"
                    theBook.Parent.Selection.VerticalAlignment = xlBottom
                Case "CENTER"
                    theBook.Parent.Selection.VerticalAlignment = xlCenter
                Case "CENTRE"
                    theBook.Parent.Selection.VerticalAlignment = xlCenter
            End Select
        End If

    End Sub
    Private Function GetXLBorderlineWeight(ByVal weightValue As String) As Long

        ' Unrecognised or empty weight words fall back to xlThin.
        Dim retVal As Long = xlThin

        Select Case weightValue.ToUpper
            Case "THIN"
                retVal = xlThin
            Case "THICK"
                retVal = xlThick
            Case "MEDIUM"
                retVal = xlMedium
        End Select

        Return retVal

    End Function
    Private Function GetXLBorderlineStyle(ByVal linestyleValue As String) As Long

        ' Unrecognised line-style words fall back to xlContinuous.
        Dim retVal As Long = xlContinuous

        Select Case linestyleValue.ToUpper
            Case "CONTINUOUS"
                retVal = xlContinuous
            Case "DASH"
                retVal = xlDash
            Case "DASHDOT"
                retVal = xlDashDot
            Case "DASHDOTDOT"
                retVal = xlDashDotDot
            Case "DOT"
                retVal = xlDot
            Case "DOUBLE"
                retVal = xlDouble
            Case "NONE"
                retVal = xlNone
            Case "SLANTDASHDOT"
                retVal = xlSlantDashDot
        End Select

        Return retVal

    End Function

    Public Function IsValidGenieWorksheet(ByVal worksheet As Object)
        ' Returns True if the worksheet holds the Genie source and data start named ranges

        Try
            Dim buffer As Object
            Dim buffer2 As Object

            ' The two results are never used; these lookups exist only to throw when either name
            ' is missing from this sheet's Names, which sends control to the Catch and returns
            ' False.
            buffer = worksheet.Names("XLGENIE_SOURCE_ID_COL").RefersToRange
            buffer2 = worksheet.Names("XLGENIE_DATASTART_ROW").RefersToRange
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Sub SetUpGlobalNamedRangeReportVariables(ByVal workbook As Object, ByVal columnSet As ColumnSet, ByVal sourceSheet As Object)

        If columnSet.GlobalReportVariables Is Nothing Then Exit Sub

        For Each reportVariable As ReportVariable In columnSet.GlobalReportVariables
            ' Only variables named "@@GLOBAL_*" whose calculation matches DISTINCTLIST are
            ' handled. The four Like patterns accept a double- or single-quoted delimiter, with or
            ' without one space after the comma. All other variables are skipped silently.
            If reportVariable.Name Like "@@GLOBAL_*" Then
                If reportVariable.Calculation Like "DISTINCTLIST(*,""*"")" _
                        Or reportVariable.Calculation Like "DISTINCTLIST(*, ""*"")" _
                        Or reportVariable.Calculation Like "DISTINCTLIST(*,'*')" _
                        Or reportVariable.Calculation Like "DISTINCTLIST(*, '*')" Then
                    Dim calcDef As String = reportVariable.Calculation
                    Dim dataRangeName As String = ""
                    Dim delimiter As String = ""
                    Dim globalName As String = reportVariable.Name
                    ' For example, "@@GLOBAL_REGIONS" becomes "XLGENIE_GLOBAL_REGIONS" before it
                    ' is passed to SafeIDMaker.GetSafeID.
                    globalName = Replace(globalName, "@@GLOBAL_", "")
                    globalName = "XLGENIE_GLOBAL_" & globalName
                    globalName = SafeIDMaker.GetSafeID(globalName)
                    calcDef = Replace(calcDef, "DISTINCTLIST(", "")
                    calcDef = Trim(calcDef)
                    ' Tracing "DISTINCTLIST($$SOURCE.Region, ';')": removing the prefix and then
                    ' the last character (the closing bracket) leaves "$$SOURCE.Region, ';'". The
                    ' first comma is at position 16, which gives the range "$$SOURCE.Region" and
                    ' the delimiter "';'".
                    calcDef = Mid(calcDef, 1, Len(calcDef) - 1)
                    Dim commaLoc As Integer = InStr(calcDef, ",")
                    dataRangeName = Mid(calcDef, 1, commaLoc - 1)
                    dataRangeName = Trim(dataRangeName)
                    delimiter = Mid(calcDef, commaLoc + 1)
                    delimiter = Trim(delimiter)
                    ' Only single-quoted delimiters are unwrapped, so "';'" becomes ";". A
                    ' double-quoted delimiter is kept as written.
                    If delimiter.StartsWith("'") And delimiter.EndsWith("'") Then
                        delimiter = Mid(delimiter, 2)
                        delimiter = Mid(delimiter, 1, Len(delimiter) - 1)
                    End If

                    ' Only when source is a SOURCE.table
                    If Not dataRangeName Like "$$SOURCE.*" Then
                        Continue For
                    End If

                    dataRangeName = Replace(dataRangeName, "$$SOURCE.", "")

                    ' The stripped name, such as "Region", must exist among the source sheet's
                    ' names; otherwise this variable is skipped and no workbook name is created
                    ' for it.
                    If Not DoesWorksheetNameRangeExist(sourceSheet, dataRangeName) Then
                        Continue For
                    End If

                    Dim distinctValues As List(Of String) = GetDistinctRangeColumn1Values(workbook, sourceSheet.Name, dataRangeName, 1)
                    Dim finalDelimitedText As String = ""

                    ' The delimiter goes only between values, so the values North and South with
                    ' ";" give "North;South".
                    For Each stringValue As String In distinctValues
                        If finalDelimitedText <> "" Then
                            finalDelimitedText &= delimiter
                        End If
                        finalDelimitedText &= stringValue
                    Next

                    ' Special Case when Distinct returns nothing, excel fails to create the named range
                    ' so force finalDelimitedText to contain some text.
                    If Not DoesWorkbookNameRangeExist(workbook, globalName) Then
                        ' Creating the name first with an empty-string formula guarantees that
                        ' workbook.Names(globalName) below can be indexed, whether or not the name
                        ' existed before.
                        workbook.Names.Add(name:=globalName, RefersToR1C1:="=""""")
                    End If

                    If String.IsNullOrEmpty(finalDelimitedText) Then
                        finalDelimitedText = " "
                    End If

                    ' The text is written as a quoted string formula, with embedded quotes
                    ' doubled. For example, a"b is stored as ="a""b", and "North;South" as
                    ' ="North;South".
                    workbook.Names(globalName).RefersToR1C1 = "=""" & Replace(finalDelimitedText, """", """""") & """"

                End If
            End If
        Next
    End Sub

    Private Function DoesWorkbookNameRangeExist(ByVal workbook As Object, ByVal nameToCheck As String)
        Dim nameFound As Boolean = False

        If String.IsNullOrEmpty(nameToCheck) Then
            Return False
        End If

        ' The comparison ignores case. An empty or null name returns False without scanning.
        For Each namedRange In workbook.Names
            If namedRange.Name.ToString.ToUpper = nameToCheck.ToUpper Then
                nameFound = True
                Exit For
            End If
        Next

        Return nameFound

    End Function

    Private Function DoesWorksheetNameRangeExist(ByVal sheet As Object, ByVal nameToCheck As String)
        Dim nameFound As Boolean = False

        If String.IsNullOrEmpty(nameToCheck) Then
            Return False
        End If

        ' Besides an exact match, a name that Excel reports with a sheet prefix, such as
        ' "Data!Region" or "'My Sheet'!Region", also matches "Region" through the "!" suffix test.
        For Each namedRange In sheet.Names
            If namedRange.Name.ToString.ToUpper = nameToCheck.ToUpper _
                    Or namedRange.Name.ToString.ToUpper.EndsWith("!" & nameToCheck.ToUpper) Then
                nameFound = True
                Exit For
            End If
        Next

        Return nameFound

    End Function

End Module
