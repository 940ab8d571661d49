' Keeps a report's column definitions, calculated columns, variables, virtual rows and cell
' modifications, stored as XML in a custom XML part of a late-bound Excel workbook, with a sidecar
' XML file beside the workbook as a fallback. The workbook constructor loads from the part first
' and reads the file only if no part was found. It then adds any worksheet columns under the
' "RawDataCols" range that are not yet defined. Edits go through the Add/Update/Delete methods,
' and deleting a column is refused while a calculation still references it. Save replaces the
' workbook part, and SaveToFile rewrites the sidecar file.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml.Linq

<XmlRoot("columnset")> Public Class ColumnSet

#Region "member variables"

    ''' <summary>
    ''' Late-bound workbook, set only by the workbook constructor; RawColumns, Save and the
    ''' design-mode name evaluation all depend on it.
    ''' </summary>
    Private mobjWB As Object
    Private mstrDataSheetName As String
    Private mxDocColSet As XDocument
    ''' <summary>
    ''' Sidecar XML path derived from the workbook's folder and base name; SaveToFile writes here.
    ''' </summary>
    Private mstrColSetXMLFile As String
    Private mstrWBPath As String
    ''' <summary>
    ''' Set when a custom XML part supplied the data, so the constructor skips the sidecar file.
    ''' </summary>
    Private mblnLoadedFromWB As Boolean
    Private mlstDataColumns As New List(Of StaticColumn)
    Private mlstIdentifierColumns As New List(Of StaticColumn)
    Private mlstCalcColumns As New List(Of CalcColumn)
    Private mlstGlobalVariables As New List(Of ReportVariable)
    Private mlstVariables As New List(Of ReportVariable)
    Private mlstVirtualRows As New List(Of VirtualRow)
    Private mlstModifyCells As New List(Of ModifyCell)
    Private mblnReportDesignMode As Boolean

#End Region

    ''' <summary>
    ''' Written as the id attribute and used as the key for finding this object's custom XML part in
    ''' the workbook.
    ''' </summary>
    Protected Friend Const COLUMNSET_IDENTIFIER As String = "d9b7ee71-5a9e-4366-910e-bfe17d136f0c"

#Region "properties"

    ''' <summary>
    ''' XML element attribute
    ''' </summary>
    <XmlAttribute("id")> Public Property ID() As String
        Get
            ' The value is fixed, so every serialised column set carries the same id, and
            ' assignments (including the one in LoadFromString) have no effect.
            ID = COLUMNSET_IDENTIFIER
        End Get
        Set(ByVal value As String)
            ' do nothing - don't want to be able to modify this
        End Set
    End Property

    ''' <summary>
    ''' XML element attribute
    ''' </summary>
    <XmlAttribute("sourcesheet")> Public Property SourceSheet() As String
        Get
            SourceSheet = mstrDataSheetName
        End Get
        Set(ByVal Value As String)
            mstrDataSheetName = Value
        End Set
    End Property

    ''' <summary>
    ''' Represents the columns we will display explicitly, which could be a subset of the raw columns on the worksheet.
    ''' </summary>
    ''' <remarks>These are our columns which correspond to actual columns on the worksheet</remarks>
    <XmlArray("datacolumns"), XmlArrayItem("column")> Public Property DataColumns() As StaticColumn()
        Get
            ' A Static local in an instance property is kept per instance, so in design mode the
            ' display-name templates are evaluated on the first read only; later changes to
            ' templates or variables are not re-evaluated.
            Static namesEvaluated As Boolean
            If mobjWB IsNot Nothing And ReportDesignMode And Not namesEvaluated Then
                For Each col In mlstDataColumns
                    col.DesignDisplayName = StringTemplateEvaluator.EvaluateStringTemplate(mobjWB, Me.SourceSheet, col.DesignDisplayNameCalc, Me.CommonReportVariables.ToList())
                Next
                namesEvaluated = True
            End If
            ' Returns a new array each call, so callers cannot change the internal list through
            ' it.
            DataColumns = mlstDataColumns.ToArray()
        End Get
        Set(ByVal Value As StaticColumn())
            ' Replaces rather than appends; the XmlSerializer assigns array properties through
            ' this setter during LoadFromString.
            mlstDataColumns.Clear()
            For Each theColumn As StaticColumn In Value
                mlstDataColumns.Add(theColumn)
            Next
        End Set
    End Property

    <XmlArray("identifiercolumns"), XmlArrayItem("column")> Public Property IdentifierColumns() As StaticColumn()
        Get
            IdentifierColumns = mlstIdentifierColumns.ToArray()
        End Get
        Set(ByVal Value As StaticColumn())

            mlstIdentifierColumns.Clear()
            For Each theColumn As StaticColumn In Value
                mlstIdentifierColumns.Add(theColumn)
            Next

        End Set
    End Property

    ''' <summary>
    ''' Columns that are pure math calcs (never mapped to a worksheet column)
    ''' </summary>
    <XmlArrayItem("calccolumn"), XmlArray("calccolumns")> Public Property CalcColumns() As CalcColumn()
        Get
            ' Same once-per-instance design-mode evaluation as DataColumns, using the common
            ' report variables as template inputs.
            Static namesEvaluated As Boolean
            If mobjWB IsNot Nothing And ReportDesignMode And Not namesEvaluated Then
                For Each col In mlstCalcColumns
                    col.DesignDisplayName = StringTemplateEvaluator.EvaluateStringTemplate(mobjWB, Me.SourceSheet, col.DesignDisplayNameCalc, Me.CommonReportVariables.ToList())
                Next
                namesEvaluated = True
            End If
            CalcColumns = mlstCalcColumns.ToArray()
        End Get
        Set(ByVal Value As CalcColumn())
            ' Columns assigned here are not hooked to BeforeCalcSetListener; only
            ' AddCalculatedColumn attaches that handler.
            mlstCalcColumns.Clear()
            For Each theColumn As CalcColumn In Value
                mlstCalcColumns.Add(theColumn)
            Next
        End Set
    End Property

    <XmlArrayItem("variable"), XmlArray("globalvariables")> Public Property GlobalReportVariables() As ReportVariable()
        Get
            GlobalReportVariables = mlstGlobalVariables.ToArray()
        End Get
        Set(ByVal Value As ReportVariable())
            mlstGlobalVariables.Clear()
            For Each theVariable As ReportVariable In Value
                mlstGlobalVariables.Add(theVariable)
            Next
        End Set
    End Property

    ''' <summary>
    ''' This is for the common report variables
    ''' </summary>
    <XmlArrayItem("variable"), XmlArray("variables")> Public Property CommonReportVariables() As ReportVariable()
        Get
            CommonReportVariables = mlstVariables.ToArray()
        End Get
        Set(ByVal Value As ReportVariable())
            mlstVariables.Clear()
            For Each theVariable As ReportVariable In Value
                mlstVariables.Add(theVariable)
            Next
        End Set
    End Property

    <XmlArrayItem("virtualrow"), XmlArray("virtualrows")> Public Property VirtualRows() As VirtualRow()
        Get
            VirtualRows = mlstVirtualRows.ToArray()
        End Get
        Set(ByVal Value As VirtualRow())
            mlstVirtualRows.Clear()
            For Each theRow As VirtualRow In Value
                mlstVirtualRows.Add(theRow)
            Next
        End Set
    End Property

    <XmlArrayItem("modifycell"), XmlArray("modifycells")> Public Property ModifyCells() As ModifyCell()
        Get
            ModifyCells = mlstModifyCells.ToArray()
        End Get
        Set(ByVal Value As ModifyCell())
            mlstModifyCells.Clear()
            For Each theCell As ModifyCell In Value
                mlstModifyCells.Add(theCell)
            Next
        End Set
    End Property

#Region "non serialised properties"

    <XmlIgnore()> Public Property ReportDesignMode() As Boolean
        Get
            ReportDesignMode = mblnReportDesignMode
        End Get
        Set(ByVal value As Boolean)
            mblnReportDesignMode = value
        End Set
    End Property

#End Region 'non serialised properties

#End Region 'properties

    Public Sub New()
        MyBase.New()

        ' set up defaults
        SourceSheet = "Sheet1"

    End Sub

    ''' <summary>
    ''' Loading order matters: the workbook part wins, the sidecar file is read only when no part
    ''' exists, and only then are raw worksheet columns merged in. For example, for a workbook named
    ''' "Sales.Q1.xlsx" the sidecar is "Sales_columnset.xml" in the same folder, because only the
    ''' text before the first dot is kept.
    ''' </summary>
    Public Sub New(ByVal theBook As Object, ByVal dataSheetName As String)
        MyBase.New()

        Dim theFileExists As Boolean
        Dim theColumnIDs As New List(Of String)
        Dim theColumnExists As Boolean

        theFileExists = False
        mstrWBPath = Replace(theBook.FullName, theBook.Name, "")
        mstrColSetXMLFile = mstrWBPath & Split(theBook.Name, ".")(0) & "_columnset.xml"
        mobjWB = theBook

        ' LoadFromWorkbook below overwrites this with the first worksheet's name, so RawColumns
        ' reads that sheet.
        mstrDataSheetName = dataSheetName

        ' Load column set info stored on the workbook
        LoadFromWorkbook(theBook)

        ' Sync up with the file serialized to disk
        If Not mblnLoadedFromWB And File.Exists(mstrColSetXMLFile) Then
            LoadFromFile(mstrColSetXMLFile)
        End If

        ' Import any raw data columns that don't already exist.  The only places where this should
        ' make any difference is when we are creating a "new" column set or updating an existing one after the data
        ' sheet has changed

        Dim theNewColumn As StaticColumn

        ' Do the data columns
        For Each theRawColumn As RawColumn In RawColumns
            ' Matching is by exact Name. A raw column named "Revenue" already defined is left
            ' untouched, while a new "Margin" gets a fresh StaticColumn with only its Name set.
            theColumnExists = False
            ' ReportDesignMode is still False here, so reading DataColumns only copies the list.
            For Each theExistingColumn As StaticColumn In DataColumns
                If theExistingColumn.Name = theRawColumn.Name Then
                    theColumnExists = True
                    Exit For
                End If
            Next

            If Not theColumnExists Then ' So, this is a new data column
                theNewColumn = GetNewDataColumn()
                theNewColumn.Name = theRawColumn.Name
                AddDataColumn(theNewColumn)
            End If

        Next

    End Sub

    Public Function GetNewDataColumn() As StaticColumn

        GetNewDataColumn = New StaticColumn

    End Function

    Public Function GetNewCalcColumn() As CalcColumn

        GetNewCalcColumn = New CalcColumn

    End Function

    Public Sub AddDataColumn(ByVal dataColumn As StaticColumn)

        mlstDataColumns.Add(dataColumn)

    End Sub

    Public Sub AddIdentifierColumn(ByVal dataColumn As StaticColumn)

        mlstIdentifierColumns.Add(dataColumn)

    End Sub

    Public Sub AddCalculatedColumn(ByVal calculatedColumn As CalcColumn)

        mlstCalcColumns.Add(calculatedColumn)
        ' Routes the column's pre-set parse event to this set's parser, so a new calculation is
        ' validated against the current data and calc columns.
        AddHandler calculatedColumn.BeforeSettingCalc_Parse, AddressOf BeforeCalcSetListener

    End Sub

    Public Sub AddCommonReportVariable(ByVal variable As ReportVariable)

        mlstVariables.Add(variable)

    End Sub

    Public Sub LoadFromWorkbook(ByVal workbook As Object)

        Dim theCustomXMLPart As Object

        ' Returns Nothing when the workbook has no part with this id.
        theCustomXMLPart = GetCustomXMLPartForSerialisedXLBIObject(workbook, ID)

        If Not theCustomXMLPart Is Nothing Then

            LoadFromString(theCustomXMLPart.XML)
            mblnLoadedFromWB = True

        End If

        ' added to get around a bug in xlbicolumnset, real answer to fix that would be to pass this in
        mstrDataSheetName = workbook.Worksheets(1).Name

    End Sub

    Public Shared Function ExistsInWorkbook(ByVal workbook As Object) As Boolean

        ' The instance exists only to read the fixed ID.
        Dim theColumnSet As New ColumnSet
        Dim theCustomXMLPart As Object

        theCustomXMLPart = GetCustomXMLPartForSerialisedXLBIObject(workbook, theColumnSet.ID)

        ExistsInWorkbook = Not theCustomXMLPart Is Nothing

    End Function

    Private Sub LoadFromString(ByVal xmlString As String)

        Dim theColumnSet As ColumnSet
        Dim theSerializer As New XmlSerializer(GetType(ColumnSet))
        Dim theReader As New StringReader(xmlString)

        ' Deserialises into a separate instance and copies each collection across through the
        ' setters, so existing lists are replaced, not merged.
        theColumnSet = theSerializer.Deserialize(theReader)
        theReader.Close()

        Me.ID = theColumnSet.ID
        Me.SourceSheet = theColumnSet.SourceSheet
        Me.DataColumns = theColumnSet.DataColumns
        Me.CalcColumns = theColumnSet.CalcColumns
        Me.IdentifierColumns = theColumnSet.IdentifierColumns
        Me.CommonReportVariables = theColumnSet.CommonReportVariables
        Me.VirtualRows = theColumnSet.VirtualRows
        Me.ModifyCells = theColumnSet.ModifyCells
        Me.GlobalReportVariables = theColumnSet.GlobalReportVariables

    End Sub

    Public Sub LoadFromFile(ByVal fileName As String)

        ' Renames the designdisplayname attribute text to designdisplaynamecalc before parsing, so
        ' a stored display name loads as the template that design mode evaluates. Attributes
        ' already named designdisplaynamecalc are not matched, because the search text ends with
        ' "=".
        LoadFromString(Replace(File.ReadAllText(fileName), "designdisplayname=", "designdisplaynamecalc="))

    End Sub

    ''' <summary>
    ''' Collects every data and calc column as the lookup set, asks the parser for the columns each
    ''' calc column's formula references, and compares them with the target by the chosen property
    ''' (ID, alias or name). It returns True at the first match and False when there are no calc
    ''' columns.
    ''' </summary>
    Private Function IsColumnUsedInAnyCalc(ByVal column As ColumnBase, ByVal columnPropertyUsedInCalc As ColumnCalculationParser.ColumnPropertyUsedInCalc) As Boolean

        Dim isUsed As Boolean = False

        ' Check the calculated columns
        Dim theAllColumnsList As New List(Of ColumnBase)

        For Each theColumn In mlstDataColumns
            theAllColumnsList.Add(theColumn)
        Next
        For Each theColumn In mlstCalcColumns
            theAllColumnsList.Add(theColumn)
        Next

        Dim theColumnCalculationParser As New ColumnCalculationParser(theAllColumnsList, columnPropertyUsedInCalc)
        For Each theCalcColumn In mlstCalcColumns
            ' Uses the parser's default member to turn the formula into the list of columns it
            ' references.
            Dim theCalcColumns As List(Of ColumnBase) = theColumnCalculationParser(theCalcColumn.Calculation)
            For Each theColumnInCalc In theCalcColumns
                'this column is used in a calculation - stop processing and return true
                If columnPropertyUsedInCalc = ColumnCalculationParser.ColumnPropertyUsedInCalc.ID AndAlso theColumnInCalc.ID = column.ID Then
                    isUsed = True
                    Exit For
                ElseIf columnPropertyUsedInCalc = ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnAlias AndAlso theColumnInCalc.AliasName = column.AliasName Then
                    isUsed = True
                    Exit For
                ElseIf columnPropertyUsedInCalc = ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnName AndAlso theColumnInCalc.Name = column.Name Then
                    isUsed = True
                    Exit For
                End If
            Next
            If isUsed Then Exit For
        Next

        Return isUsed

    End Function

    ''' <summary>
    ''' Parses a formula against all current data and calc columns, resolving references by the
    ''' given property; BeforeCalcSetListener uses this with ColumnName.
    ''' </summary>
    Public Function ParseCalculation(ByVal calculation As String, ByVal columnPropertyUsedInCalc As ColumnCalculationParser.ColumnPropertyUsedInCalc) As ExpressionParser.ParseResult

        Dim theColumnCalculationParser As ColumnCalculationParser
        Dim theColumnsList As New List(Of ColumnBase)

        For Each theColumn As StaticColumn In mlstDataColumns
            theColumnsList.Add(theColumn)
        Next

        For Each theColumn As CalcColumn In mlstCalcColumns
            theColumnsList.Add(theColumn)
        Next

        theColumnCalculationParser = New ColumnCalculationParser(theColumnsList, columnPropertyUsedInCalc)
        ParseCalculation = theColumnCalculationParser.Parse(calculation)

    End Function

    Public Sub UpdateDataColumn(ByVal columnToUpdate As StaticColumn)

        ' TypeOf is False for Nothing, so passing Nothing does nothing instead of throwing.
        If TypeOf columnToUpdate Is StaticColumn Then

            Dim theColumn As StaticColumn
            Dim theTempList As New List(Of StaticColumn)
            Dim foundIt As Boolean

            theColumn = columnToUpdate

            foundIt = False
            For Each test In mlstDataColumns
                ' Rebuilds the list in order, swapping in the argument for every entry with the
                ' same Name. If no entry matches, the exception is thrown before the list is
                ' replaced, so the set stays unchanged.
                If test.Name <> theColumn.Name Then
                    theTempList.Add(test)
                Else
                    foundIt = True
                    theTempList.Add(theColumn)
                End If
            Next

            If Not foundIt Then

                Throw New Exception("Column to update not found")

            End If

            ' Swaps in a new list object; arrays returned earlier by DataColumns still hold the
            ' old entries.
            mlstDataColumns = theTempList

        End If

    End Sub

    Public Sub UpdateCalcColumn(ByVal columnToUpdate As CalcColumn)


        If TypeOf columnToUpdate Is CalcColumn Then

            Dim theColumn As CalcColumn
            Dim theTempList As New List(Of CalcColumn)
            Dim foundIt As Boolean

            theColumn = columnToUpdate

            foundIt = False
            For Each test In mlstCalcColumns
                ' Calc columns are matched by AliasName, not Name as with data columns.
                If test.AliasName <> theColumn.AliasName Then
                    theTempList.Add(test)
                Else
                    foundIt = True
                    theTempList.Add(theColumn)
                End If
            Next

            If Not foundIt Then

                Throw New Exception("Column to update not found")

            End If

            mlstCalcColumns = theTempList

        End If

    End Sub

    'This method looks a column from removal 
    Public Sub DeleteDataColumn(ByVal columnToRemove As StaticColumn)

        ' References are checked by column name, so a formula that names this column blocks the
        ' delete.
        If IsColumnUsedInAnyCalc(columnToRemove, ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnName) Then
            Throw New Exception("Can't remove this column as it is used in a calculation")
        End If

        ' List.Remove removes only the first equal item and does nothing if the column is absent.
        mlstDataColumns.Remove(columnToRemove)

    End Sub

    'This method looks a column from removal 
    Public Sub DeleteCalcColumn(ByVal columnToRemove As CalcColumn)

        If IsColumnUsedInAnyCalc(columnToRemove, ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnName) Then
            Throw New Exception("Can't remove this column as it is used in a calculation")
        End If

        mlstCalcColumns.Remove(columnToRemove)

    End Sub

    Public Sub DeleteCommonReportVariable(ByVal variable As ReportVariable)

        mlstVariables.Remove(variable)

    End Sub

    Public Sub DeleteIdentifierColumn(ByVal dataColumn As StaticColumn)

        mlstIdentifierColumns.Remove(dataColumn)

    End Sub

    Public Sub SaveToFile()

        Dim theSerializer As XmlSerializer = New XmlSerializer(GetType(ColumnSet))
        ' Overwrites any existing sidecar file at the path set by the workbook constructor.
        Dim theWriter As New StreamWriter(mstrColSetXMLFile)

        theSerializer.Serialize(theWriter, Me)
        theWriter.Close()

    End Sub

    Public Sub Save()

        Dim theSerializer As XmlSerializer
        Dim theStringWriter As New StringWriter
        Dim theCustomPart As Object

        theSerializer = New XmlSerializer(GetType(ColumnSet))

        ' The old part is found before the new one is added, so only the previous copy is deleted
        ' and the workbook keeps one part with this id.
        theCustomPart = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, Me.ID)
        theSerializer.Serialize(theStringWriter, Me)

        If Not theCustomPart Is Nothing Then theCustomPart.Delete()

        mobjWB.CustomXMLParts.Add(theStringWriter.ToString())
        theStringWriter.Close()

    End Sub

    ''' <summary>
    ''' Each column in the "RawDataCols" range of the data sheet counts as raw only if a defined
    ''' name refers to it; reading the name of an unnamed column throws, and that column is skipped.
    ''' The sheet prefix is stripped, so "Data!Revenue" becomes "Revenue".
    ''' </summary>
    <XmlIgnore()> Public ReadOnly Property RawColumns() As List(Of RawColumn)
        Get
            Dim theReturn As List(Of RawColumn)

            Dim theRange As Object
            Dim theSheet As Object
            Dim theColumnName As String
            Dim theName As String
            Dim thePos As Object

            theSheet = mobjWB.Worksheets(mstrDataSheetName)
            theRange = theSheet.Range("RawDataCols")
            theReturn = New List(Of RawColumn)

            For thePos = 1 To theRange.Columns.Count
                Try
                    theColumnName = theRange.Columns(thePos).Name.Name
                    theName = Replace(theColumnName, mstrDataSheetName & "!", "")
                    theReturn.Add(New RawColumn(mstrDataSheetName, theName))
                Catch ex As Exception
                    ' Do Nothing for now - This is not a raw column
                End Try
            Next

            RawColumns = theReturn

        End Get
    End Property

    ''' <summary>
    ''' Handler for CalcColumn.BeforeSettingCalc_Parse; fills the ByRef result so the raising column
    ''' receives the parse outcome.
    ''' </summary>
    Friend Sub BeforeCalcSetListener(ByVal calc As String, ByRef parseResult As ExpressionParser.ParseResult)

        parseResult = ParseCalculation(calc, ColumnCalculationParser.ColumnPropertyUsedInCalc.ColumnName)

    End Sub

    ''' <summary>
    ''' Splits a formula into operators, numbers and column references. Spaces are removed first,
    ''' each of + - / * ( ) becomes its own token, and the text between them becomes an operand. For
    ''' example, "Sales * (1 + Tax)" gives Sales, *, (, 1, +, Tax, ).
    ''' </summary>
    Public Function GetCalculationElements(ByVal calculation As String) As List(Of Object)

        Dim thePos As Long
        Dim theCalculation As String
        Dim theElement As String
        Dim theElements() As String
        Dim theCalcElements As New List(Of Object)
        Dim theDataCol As StaticColumn
        Dim theCalcCol As CalcColumn

        theCalculation = calculation
        thePos = 0

        theElements = {"+", "-", "/", "*", "(", ")"}

        Dim theData As String = ""
        theCalculation = Replace(theCalculation, " ", "")
        ' A leading minus is split off like any operator: "-5" becomes "-" and "5".
        For thePos = 0 To theCalculation.Length - 1

            theElement = theCalculation.Chars(thePos)
            If Array.IndexOf(theElements, theElement) >= 0 Then

                If theData <> "" Then
                    theCalcElements.Add(theData)
                End If
                theCalcElements.Add(theElement)
                theData = ""
            Else
                theData = theData & theElement
                ' The trailing operand has no following operator to flush it, so it is added at
                ' the last character.
                If thePos = theCalculation.Length - 1 Then
                    theCalcElements.Add(theData)
                End If

            End If

        Next

        For thePos = 0 To theCalcElements.Count - 1

            theElement = theCalcElements(thePos)
            If Array.IndexOf(theElements, theElement) < 0 Then

                ' Numeric operands such as "1.5" stay strings; any other operand is looked up as a
                ' column.
                If Not IsNumeric(theElement) Then

                    'we have a column here
                    For Each theDataCol In Me.DataColumns
                        ' Names are compared case-insensitively. theElement remains the original
                        ' text, so if a calc column has the same name, the calc loop below
                        ' overwrites the data column. A name that matches neither stays a string.
                        If theDataCol.Name.ToUpper = theElement.ToUpper Then
                            theCalcElements(thePos) = theDataCol
                            Exit For
                        End If
                    Next

                    For Each theCalcCol In Me.CalcColumns
                        If theCalcCol.Name.ToUpper = theElement.ToUpper Then
                            theCalcElements(thePos) = theCalcCol
                            Exit For
                        End If
                    Next

                End If

            End If

        Next

        GetCalculationElements = theCalcElements

    End Function

End Class
