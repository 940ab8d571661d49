' Keeps one workbook's set of row groups: data groups, one per distinct value of a grouping
' column, and calc groups defined by calculations over other groups. The constructor loads a saved
' set from a custom XML part stored in the workbook, or failing that from an XML file beside it,
' then adds a data group for each column value not yet present. ReportDataGroups and
' ReportCalcGroups narrow the set to what a report's filter can reach, using CalcGroupParser to
' find which groups each calculation uses. Save and SaveToFile write the set back as XML through
' the same serializer used for loading.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml

<XmlRoot("rowgroupset")>
Public Class RowGroupSet

    ''' <summary>
    ''' Late-bound workbook, kept only by the workbook constructor; Save needs it to reach
    ''' CustomXMLParts.
    ''' </summary>
    Private mobjWB As Object
    Private mstrID As String
    Private mstrDataSheetName As String
    ''' <summary>
    ''' Full path of the fallback XML file, built in the workbook constructor; SaveToFile writes
    ''' here.
    ''' </summary>
    Private mstrRowGroupSetXMLFile As String
    Private mstrWBPath As String
    Private mstrGroupByCol As String
    ''' <summary>
    ''' Set only when LoadFromWorkbook finds a matching custom XML part; the constructor then skips
    ''' the file fallback.
    ''' </summary>
    Private mblnLoadedFromWB As Boolean

    Private mlstDataGroups As New List(Of DataGroup)
    Private mlstCalcGroups As New List(Of CalcGroup)

    Sub New()

    End Sub

    ''' <summary>
    ''' GroupByColumn must be set before LoadFromWorkbook, because the ID getter derives the ID from
    ''' it and caches it on first read, and the custom XML part is looked up by that ID.
    ''' </summary>
    Sub New(theBook As Object, dataSheetName As String, Optional colToGroupBy As String = "")

        Dim lstValues As New List(Of String)
        ' Removing the file name from the full name leaves the folder with its trailing separator,
        ' e.g. "C:\Reports\Sales.xlsx" gives "C:\Reports\".
        mstrWBPath = Replace(theBook.FullName, theBook.Name, "")
        ' Only the text before the first dot is kept, so for "Sales.xlsx" grouped by "B" the file
        ' is "C:\Reports\Sales_rowgroupset_B.xml"; with no column the underscore is dropped too.
        mstrRowGroupSetXMLFile = mstrWBPath & Split(theBook.Name, ".")(0) _
                & "_rowgroupset" & IIf(colToGroupBy <> "", "_", "") & colToGroupBy & ".xml"

        GroupByColumn = colToGroupBy
        Me.LoadFromWorkbook(theBook)
        If mblnLoadedFromWB = False And File.Exists(mstrRowGroupSetXMLFile) Then Me.LoadFromString(File.ReadAllText(mstrRowGroupSetXMLFile))
        If Me.GroupByColumn <> "" Then

            lstValues = modExcelUtilities.GetDistinctRangeColumn1Values(theBook, dataSheetName, Me.GroupByColumn, 1)
            For Each strVal As String In lstValues

                Dim strID As String = SafeIDMaker.GetSafeID(strVal)

                ' Names are compared with exact case here, so loaded groups keep their saved IDs
                ' and only new values get a fresh group.
                If Me.mlstDataGroups.Where(Function(x) x.Name = strVal).Count = 0 Then
                    Me.mlstDataGroups.Add(New DataGroup _
                                                    With {.Name = strVal, _
                                                          .ID = strID})
                End If

            Next strVal

        End If

        mobjWB = theBook

        mstrDataSheetName = dataSheetName

    End Sub

    Public Sub LoadFromWorkbook(workbook As Object)

        ' The part is found by ID, which is the fixed BaseID plus "|" and the grouping column
        ' unless a loaded ID replaced it.
        Dim objXMLPart = modXLBI.GetCustomXMLPartForSerialisedXLBIObject(workbook, ID)

        If Not objXMLPart Is Nothing Then
            LoadFromString(objXMLPart.XML)
            mblnLoadedFromWB = True
        End If

    End Sub


    ''' <summary>
    ''' Deserializes into a separate instance and copies its values through this instance's
    ''' properties, so the CalcGroups setter wires each loaded calc group's parse event to this set.
    ''' </summary>
    Private Sub LoadFromString(xmlString As String)

        Dim sr As StringReader
        Dim objXMLSer = New XmlSerializer(GetType(RowGroupSet))
        sr = New StringReader(xmlString)
        Dim objObject As RowGroupSet = objXMLSer.Deserialize(sr)
        sr.Close()

        Me.ID = objObject.ID
        Me.DataGroups = objObject.DataGroups
        Me.CalcGroups = objObject.CalcGroups
        Me.GroupByColumn = objObject.GroupByColumn

    End Sub

    <XmlIgnore()> _
    Public ReadOnly Property BaseID() As String
        Get
            Return "bbeb29c0-5b20-4e08-b7f4-d07efce6c45f"
        End Get
    End Property

    <XmlAttribute("id")> _
    Public Property ID() As String
        Get
            ' The ID is built once and cached; changing GroupByColumn later does not change an ID
            ' already read.
            If String.IsNullOrEmpty(mstrID) Then
                mstrID = Me.BaseID & "|" & GroupByColumn
            End If
            Return mstrID
        End Get
        Set(value As String)
            mstrID = value
        End Set
    End Property

    <XmlAttribute("groupbycolumn")> _
    Public Property GroupByColumn() As String
        Get
            Return mstrGroupByCol
        End Get
        Set(value As String)
            mstrGroupByCol = value
        End Set
    End Property

    <XmlArrayItem("group")> _
    <XmlArray("datagroups")> _
    Public Property DataGroups() As DataGroup()
        Set(value() As DataGroup)
            Me.mlstDataGroups.Clear()
            For Each objGroup As DataGroup In value
                Me.mlstDataGroups.Add(objGroup)
            Next objGroup
        End Set
        Get
            Return Me.mlstDataGroups.ToArray

        End Get
    End Property

    ''' <summary>
    ''' Default property: returns the data groups that have at least one row in the data sheet
    ''' passing the report filter, in order of first appearance, each once.
    ''' </summary>
    Default Public ReadOnly Property ReportDataGroups(ByVal theBook As Object, _
                                              ByVal dataSheetName As String, _
                                              ByVal report As ReportDefinition) As DataGroup()
        Get
            Try

                Dim objReportDataGroups As New List(Of DataGroup)

                Dim objDataSheet = theBook.Worksheets(dataSheetName)

                ' No filter, or a filter without values, means every data group stays available.
                If report.Filter Is Nothing Then
                    Return Me.DataGroups
                Else
                    If report.Filter.FilterValues Is Nothing Then Return Me.DataGroups
                    If report.Filter.FilterValues.Length = 0 Then Return Me.DataGroups
                End If

                Dim numRows As Long = modExcelUtilities.GetUsedRowsIncludingUnusedFirstRows(objDataSheet)

                Dim objGroupColumnRange As Object = objDataSheet.Range(GroupByColumn)
                Dim numGroupColumn As Long = objGroupColumnRange.Column

                Dim objFilterColumnRange As Object = objDataSheet.Range(report.Filter.FilterColumn)
                Dim numFilterColumn As Long = objFilterColumnRange.Column

                ' Data is read from row 2 down, row 1 being taken as headers; both columns cover
                ' the same rows so index x pairs a group value with its filter value.
                Dim objReportGroupSetRange As Object = objDataSheet.Range(objDataSheet.Cells(2, numGroupColumn), _
                                                objDataSheet.Cells(numRows, numGroupColumn))

                Dim objReportFilterSetRange As Object = objDataSheet.Range(objDataSheet.Cells(2, numFilterColumn), _
                                                objDataSheet.Cells(numRows, numFilterColumn))

                ' Value of a multi-cell range is a two-dimensional array indexed (row, 1), which
                ' is why the loop reads column 1 of each.
                Dim objReportGroupSetValues As Object = objReportGroupSetRange.Value
                Dim objReportFilterSetValues As Object = objReportFilterSetRange.Value

                Dim strVal As String
                Dim strFilterVal As String
                Dim blnInFilter As Boolean
                Dim blnInGroupSet As Boolean
                Dim x As Long
                Dim objGroup As DataGroup
                Dim objFilterValue As ReportFilterValue

                If Not objReportGroupSetValues Is Nothing And _
                        Not objReportFilterSetValues Is Nothing Then

                    For x = LBound(objReportGroupSetValues) To UBound(objReportGroupSetValues)

                        ' Example: rows (North, Y), (South, N), (north, Y) with filter values {Y}
                        ' give only the North group, since filter values match exactly but group
                        ' names match ignoring case.
                        strVal = objReportGroupSetValues(x, 1)
                        strFilterVal = objReportFilterSetValues(x, 1)
                        blnInFilter = False
                        blnInGroupSet = False
                        objGroup = Nothing

                        If Not strVal Is Nothing Then

                            For Each objFilterValue In report.Filter.FilterValues
                                If objFilterValue.Value = strFilterVal Then
                                    blnInFilter = True
                                    Exit For
                                End If
                            Next objFilterValue

                            For Each objDataGroup As DataGroup In Me.DataGroups
                                If objDataGroup.Name.ToUpper = strVal.ToUpper Then
                                    blnInGroupSet = True
                                    objGroup = objDataGroup
                                    Exit For
                                End If
                            Next objDataGroup

                            If blnInFilter And blnInGroupSet Then

                                ' IndexOf keeps each group once however many rows select it.
                                If objReportDataGroups.IndexOf(objGroup) < 0 Then
                                    objReportDataGroups.Add(objGroup)
                                End If

                            End If

                        End If

                    Next x

                End If

                Return objReportDataGroups.ToArray

            Catch ex As Exception
                Return Me.DataGroups
            End Try
        End Get
    End Property

    <XmlArrayItem("group")> _
    <XmlArray("calcgroups")> _
    Public Property CalcGroups As CalcGroup()
        Set(value As CalcGroup())
            Me.mlstCalcGroups.Clear()
            For Each objGroup As CalcGroup In value

                AddHandler objGroup.BeforeSettingCalc_Parse, AddressOf Me.BeforeCalcSetListener

                Me.mlstCalcGroups.Add(objGroup)
            Next objGroup

        End Set
        Get
            Return mlstCalcGroups.ToArray

        End Get
    End Property

    'This function might be improved a bit. The idea here is to job out those data and calc
    'groups that cant be used in the report to avoid them appearing in e.g. dropdowns in the
    'column def and calculation interface.
    Public ReadOnly Property ReportCalcGroups(ByVal theBook As Object, _
                                              ByVal dataSheetName As String, _
                                              ByVal report As ReportDefinition) As CalcGroup()
        Get
            Dim objNewCalcGroups As New List(Of CalcGroup)
            Dim objFinalCalcGroups As New List(Of CalcGroup)
            ' Parsers are given every data and calc group, so a calculation can name any group;
            ' inclusion is judged afterwards against the report lists.
            Dim objNewGroupSet As New List(Of RowGroupBase)

            Dim objReportDataGroups = Me.ReportDataGroups(theBook, dataSheetName, report)

            For Each objGroup As DataGroup In DataGroups
                objNewGroupSet.Add(objGroup)
            Next objGroup

            For Each objGroup As CalcGroup In CalcGroups
                objNewGroupSet.Add(objGroup)
            Next objGroup

            ' In the first pass, a calc group is dropped when any data group it uses is outside
            ' the report's data groups. blnUsesExcludedGroup set to True means the group is excluded.
            For Each objCalcGroup In CalcGroups
                Dim objCalcGroupParser As New CalcGroupParser(objNewGroupSet)
                Dim blnUsesExcludedGroup As Boolean = False
                ' Indexing the parser with a calculation returns the groups that calculation
                ' references.
                Dim objUsedGroups = objCalcGroupParser(objCalcGroup.Calculation)

                For Each objGroup In objUsedGroups
                    If TypeOf objGroup Is DataGroup Then
                        Dim objDataGroup As DataGroup = objGroup

                        If Array.IndexOf(objReportDataGroups, objDataGroup) < 0 Then
                            blnUsesExcludedGroup = True
                            Exit For
                        End If

                    End If
                Next objGroup

                If blnUsesExcludedGroup = False Then objNewCalcGroups.Add(objCalcGroup)

            Next objCalcGroup

            'Now, more passes. Some calcgroups may rely on other calcgroups that arent in the
            'final list, meaning we need to remove them, until a pass removes none
            Do
                objFinalCalcGroups = New List(Of CalcGroup)
                For Each objCalcGroup In objNewCalcGroups
                    Dim objCalcGroupParser As New CalcGroupParser(objNewGroupSet)
                    Dim blnUsesExcludedGroup As Boolean = False
                    Dim objUsedGroups = objCalcGroupParser(objCalcGroup.Calculation)

                    For Each objGroup In objUsedGroups
                        If TypeOf objGroup Is CalcGroup Then
                            Dim objCG As CalcGroup = objGroup
                            If objNewCalcGroups.IndexOf(objCG) < 0 Then
                                blnUsesExcludedGroup = True
                                Exit For
                            End If
                        End If
                    Next objGroup

                    If blnUsesExcludedGroup = False Then objFinalCalcGroups.Add(objCalcGroup)

                Next objCalcGroup
                ' The final list is always a subset of the current one, so equal counts mean
                ' nothing was removed; otherwise the list shrinks, so the loop ends.
                If objFinalCalcGroups.Count = objNewCalcGroups.Count Then Exit Do
                objNewCalcGroups = objFinalCalcGroups
            Loop


            Return objFinalCalcGroups.ToArray
        End Get
    End Property

    Public Function GetNewDataColumn() As StaticColumn
        Return New StaticColumn
    End Function

    Public Function GetNewCalcColumn() As CalcColumn
        Return New CalcColumn
    End Function

    ''' <summary>
    ''' Appended without checking for an existing group of the same name.
    ''' </summary>
    Public Sub AddDataGroup(dataGroup As DataGroup)
        Me.mlstDataGroups.Add(dataGroup)
    End Sub

    Public Sub AddCalculatedGroup(calculatedGroup As CalcGroup)
        ' Wired like groups set through CalcGroups, so parsing its calculation resolves names
        ' against this set.
        AddHandler calculatedGroup.BeforeSettingCalc_Parse, AddressOf Me.BeforeCalcSetListener
        Me.mlstCalcGroups.Add(calculatedGroup)
    End Sub

    ''' <summary>
    ''' Matches by ID against the groups every calc group's calculation references, stopping at the
    ''' first hit.
    ''' </summary>
    Private Function IsGroupUsedInAnyCalc(group As RowGroupBase) As Boolean

        Dim blnIsUsed As Boolean = False
        Dim objArgGroupSet As New List(Of RowGroupBase)
        Dim objCalcGroupParser As CalcGroupParser

        For Each objDG As DataGroup In Me.mlstDataGroups
            objArgGroupSet.Add(objDG)
        Next objDG

        For Each objCalcG As CalcGroup In Me.mlstCalcGroups
            objArgGroupSet.Add(objCalcG)
        Next objCalcG

        objCalcGroupParser = New CalcGroupParser(objArgGroupSet)

        For Each objCalcG As CalcGroup In Me.mlstCalcGroups
            Dim objParseResultGroups = objCalcGroupParser(objCalcG.Calculation)

            For Each objRGB In objParseResultGroups
                If objRGB.ID = group.ID Then
                    blnIsUsed = True
                    Exit For
                End If
            Next objRGB
            If blnIsUsed Then Exit For
        Next objCalcG

        Return blnIsUsed

    End Function

    ''' <summary>
    ''' Resolves group references in a calculation against all current data and calc groups;
    ''' BeforeCalcSetListener calls this when a calc group's calculation is set.
    ''' </summary>
    Public Function ParseCalculation(calculation As String) As ExpressionParser.ParseResult
        Dim objAllGroups As New List(Of RowGroupBase)
        Dim objCalcGroupParser As CalcGroupParser

        For Each objDG As DataGroup In Me.mlstDataGroups
            objAllGroups.Add(objDG)
        Next objDG

        For Each objCG As CalcGroup In Me.mlstCalcGroups
            objAllGroups.Add(objCG)
        Next objCG

        objCalcGroupParser = New CalcGroupParser(objAllGroups)

        Return objCalcGroupParser.Parse(calculation)

    End Function

    Public Sub DeleteDataGroup(dataGroupToRemove As DataGroup)
        Dim objDG As DataGroup = Nothing

        ' Found by name with exact case, so the argument may be a different instance with the same
        ' name; the stored instance is the one removed.
        For Each objGroup As DataGroup In mlstDataGroups
            If objGroup.Name = dataGroupToRemove.Name Then
                objDG = objGroup
                Exit For
            End If
        Next objGroup

        If objDG Is Nothing Then Throw New Exception("Data group to delete not found")
        ' As for calc groups, a group that a calculation uses stays.
        If Me.IsGroupUsedInAnyCalc(objDG) Then Throw New Exception("Can't remove this group as it is used in a calculation")

        mlstDataGroups.Remove(objDG)

    End Sub

    Public Sub DeleteCalcGroup(groupToRemove As CalcGroup)
        ' Removal goes through List.Remove, so a group not in the list is ignored without an
        ' exception.
        If Me.IsGroupUsedInAnyCalc(groupToRemove) Then
            Throw New Exception("Can't remove this group as it is used in a calculation")
        Else
            mlstCalcGroups.Remove(groupToRemove)
        End If

    End Sub

#Region "Save"

    Public Sub SaveToFile()

        ' Same serializer shape as LoadFromString, so a file written here can be loaded by the
        ' constructor's file fallback.
        Dim objXMLSer = New XmlSerializer(GetType(RowGroupSet))
        Dim objWriter As StreamWriter

        objWriter = New StreamWriter(mstrRowGroupSetXMLFile)

        objXMLSer.Serialize(objWriter, Me)
        objWriter.Close()

    End Sub

    Public Sub Save()
        Dim objXMLSer = New XmlSerializer(GetType(RowGroupSet))
        Dim objSWriter As StringWriter = New StringWriter()

        ' Looked up before serializing so the old part with the same ID is deleted and replaced
        ' rather than duplicated.
        Dim objExistingXMLPart = modXLBI.GetCustomXMLPartForSerialisedXLBIObject(mobjWB, Me.ID)

        objXMLSer.Serialize(objSWriter, Me)

        If Not objExistingXMLPart Is Nothing Then
            objExistingXMLPart.Delete()
        End If

        mobjWB.CustomXMLParts.Add(objSWriter.ToString)

        objSWriter.Close()
    End Sub

#End Region

#Region "Handlers"


    ''' <summary>
    ''' Fills the caller's ByRef parseResult, which lets a calc group have its calculation parsed
    ''' against this set's groups.
    ''' </summary>
    Friend Sub BeforeCalcSetListener(calc As String, ByRef parseResult As ExpressionParser.ParseResult)
        parseResult = Me.ParseCalculation(calc)
    End Sub

#End Region

    ''' <summary>
    ''' Splits a calculation into tokens, then swaps each token naming a group ID for that group
    ''' object; symbols, numbers and unknown tokens stay as strings.
    ''' </summary>
    Public Function GetCalculationElements(calculation As String) As List(Of Object)
        Dim objCalcElements As New List(Of Object)
        Dim strChars = calculation
        Dim c As Long = 0
        Dim strChar As String
        Dim objGroup As DataGroup
        Dim objCalcGroup As CalcGroup
        Dim strSymbols As String() = New String(5) {"+", "-", "/", "*", "(", ")"}
        Dim strTempElem As String = ""

        ' Spaces are removed first, so "A 1" and "A1" give the same token.
        strChars = Replace(strChars, " ", "")

        'Pass 1
        For c = 0 To strChars.Length - 1
            strChar = strChars.Chars(c)

            If Array.IndexOf(strSymbols, strChar) >= 0 Then

                If strTempElem <> "" Then objCalcElements.Add(strTempElem)
                objCalcElements.Add(strChar)
                strTempElem = ""

            Else

                strTempElem = strTempElem & strChar
                ' The last token has no symbol after it to flush it, so it is added when the final
                ' character is reached.
                If c = strChars.Length - 1 Then objCalcElements.Add(strTempElem)

            End If

        Next c

        'Pass 2 - Identify IDs
        For c = 0 To objCalcElements.Count - 1

            strChar = objCalcElements(c)

            ' Only non-symbol tokens can be group references; numeric ones are left unchanged.
            If Array.IndexOf(strSymbols, strChar) < 0 Then

                If IsNumeric(strChar) Then
                Else

                    For Each objGroup In Me.DataGroups
                        If objGroup.ID.ToUpper = strChar.ToUpper Then
                            objCalcElements(c) = objGroup
                            Exit For
                        End If
                    Next objGroup

                    ' IDs are matched ignoring case and checked against calc groups after data
                    ' groups, so when both share an ID the calc group ends up in the list.
                    For Each objCalcGroup In Me.CalcGroups
                        If objCalcGroup.ID.ToUpper = strChar.ToUpper Then
                            objCalcElements(c) = objCalcGroup
                            Exit For
                        End If
                    Next objCalcGroup

                End If

            End If

        Next c

        Return objCalcElements
    End Function

End Class
