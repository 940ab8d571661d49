' Holds a report definition as an object graph that XmlSerializer maps to and from XML. The
' definition covers columns, groupings, filter, styles, variables and custom rows.
' ReportDefinition keeps private lists and exposes them as array properties, so the serializer can
' write them and rebuild them on load; add, insert and delete methods edit those lists directly. A
' definition is saved either to a plain file or to a workbook custom XML part found by its ID.
' Loading deserializes into a temporary instance and then copies its properties onto the current
' one. ReportFilter, ReportFilterValue and ReportGroupOrderItem are smaller serializable pieces of
' the same graph.
Imports System.Xml.Serialization
Imports System.IO
Imports System.IO.Path

<Xmlroot("report")>
Public Class ReportDefinition
    Private mstrID As String
    Private mstrName As String
    Private mobjFilter As New ReportFilter
    Private mlstLeftColumns As New List(Of ReportColumn)
    Private mlstMeasureColumns As New List(Of ReportColumn)
    Private mlstCustomGroupOrderItems As New List(Of ReportGroupOrderItem)
    Private mobjIdentifierCol As ReportColumn
    Private mlstIdentifierColumns As New List(Of ReportColumn)
    Private mstrReportFont As String
    Private mobjPageField As ReportColumn
    Private mobjHorizontalGroupBy As ReportColumn
    Private mlstVerticalGroupByCols As New List(Of ReportColumn)
    Private mobjHeaderRegion As ReportRegion
    Private mobjFooterRegion As ReportRegion
    Private mobjMeasureColsStyle As New StyleInfo
    Private mobjGroupSubtotalStyle As New StyleInfo
    Private mobjGroupDataBlockStyle As New StyleInfo
    Private mobjColSwitchBoard As ColumnSwitchBoard
    Private mlstVariables As New List(Of ReportVariable)
    Private mobjModifyRow As New ReportModifyRow
    Private mlstCustomRows As New List(Of ReportCustomRow)
    Private mstrDefaultMeasureColsNumberFormat As String
    Private mstrReportHeading As String
    Private mobjReportHeadingStyle As New StyleInfo
    Private mstrReportingTreeName As String
    ''' <summary>
    ''' Prefix of every generated ID, joined to the report name with a pipe; LoadFromWorkbook
    ''' rebuilds the same key from a report name to find a saved definition.
    ''' </summary>
    Public Const BASE_ID As String = "b1bebbbb-a07c-4791-a7eb-1df0307fd73c"
    ''' <summary>
    ''' Sets the defaults a new report starts with. XmlSerializer also runs this parameterless
    ''' constructor before applying values read from XML, so any element missing from saved XML
    ''' keeps these defaults.
    ''' </summary>
    Sub New()
        ' Initialise Font to Arial 8
        Font = "name:Arial;size:8"
        ' Set default formats
        MeasureColsStyle.Border = "bottomweight:thin;topweight:thin;leftweight:thin;rightweight:thin"
        MeasureColsStyle.BackColor = "0.299981688894314"
        MeasureColsStyle.HAlign = "centre"
        GroupSubtotalStyle.Border = "bottomweight:thin"
        GroupSubtotalStyle.Font = "fontstyle:bold"
        GroupDataBlockStyle.Border = "bottomweight:thin;topweight:thin;leftweight:thin;rightweight:thin"
    End Sub
    ''' <summary>
    ''' The ID is built lazily from the name on first read and then cached, so renaming the report
    ''' afterwards leaves the ID unchanged. For example, Name "Sales" with no ID assigned yields
    ''' BASE_ID followed by "|Sales". Serialization reads this getter, so saved XML carries a
    ''' generated id even when none was set.
    ''' </summary>
    <XmlAttribute("id")> Public Property ID As String
        Get
            If String.IsNullOrEmpty(mstrID) Then
                mstrID = BASE_ID & "|" & Name
            End If
            Return mstrID
        End Get
        Set(ByVal value As String)
            mstrID = value
        End Set
    End Property

    <XmlAttribute("name")> Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property
    <XmlAttribute("font")> Public Property Font() As String
        Get
            Return mstrReportFont
        End Get
        Set(ByVal value As String)
            mstrReportFont = value
        End Set
    End Property
    <XmlElement("pagefield")> Public Property PageField() As ReportColumn
        Get
            Return mobjPageField
        End Get
        Set(ByVal value As ReportColumn)
            mobjPageField = value
        End Set
    End Property
    <XmlElement("horizontalgroupby")> Public Property HorizontalGroupByColumn() As ReportColumn
        Get
            Return mobjHorizontalGroupBy
        End Get
        Set(ByVal value As ReportColumn)
            mobjHorizontalGroupBy = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns a new array copy, so editing that array does not change the report; use
    ''' the add and delete methods or assign a whole array. The setter clears and refills the list,
    ''' which is how XmlSerializer restores it on load.
    ''' </summary>
    <XmlArrayItem("column"), XmlArray("verticalgroupbycolumns")> Public Property VerticalGroupByColumns() As ReportColumn()
        Get
            Return mlstVerticalGroupByCols.ToArray
        End Get
        Set(ByVal value As ReportColumn())
            mlstVerticalGroupByCols.Clear()
            For Each objColumn As ReportColumn In value
                mlstVerticalGroupByCols.Add(objColumn)
            Next
        End Set
    End Property
    ''' <summary>
    ''' XML element names differ from property names here and below (datacols for measure columns,
    ''' grouping for group), so XML written by hand must use the element names.
    ''' </summary>
    <XmlElement("datacolsheadingformat")> Public Property MeasureColsStyle() As StyleInfo
        Get
            Return mobjMeasureColsStyle
        End Get
        Set(ByVal value As StyleInfo)
            mobjMeasureColsStyle = value
        End Set
    End Property
    <XmlElement("groupingsubtotalformat")> Public Property GroupSubtotalStyle() As StyleInfo
        Get
            Return mobjGroupSubtotalStyle
        End Get
        Set(ByVal value As StyleInfo)
            mobjGroupSubtotalStyle = value
        End Set
    End Property
    <XmlElement("groupingdatablockformat")> Public Property GroupDataBlockStyle() As StyleInfo
        Get
            Return mobjGroupDataBlockStyle
        End Get
        Set(ByVal value As StyleInfo)
            mobjGroupDataBlockStyle = value
        End Set
    End Property
    <XmlElement("defaultdatacolsnumberformat")> Public Property DefaultMeasureColsNumberFormat() As String
        Get
            Return mstrDefaultMeasureColsNumberFormat
        End Get
        Set(ByVal value As String)
            mstrDefaultMeasureColsNumberFormat = value
        End Set
    End Property
    <XmlElement("reportheading")> Public Property ReportHeading As String
        Get
            Return mstrReportHeading
        End Get
        Set(ByVal value As String)
            mstrReportHeading = value
        End Set
    End Property
    <XmlElement("reportheadingformat")> Public Property ReportHeadingStyle() As StyleInfo
        Get
            Return mobjReportHeadingStyle
        End Get
        Set(ByVal value As StyleInfo)
            mobjReportHeadingStyle = value
        End Set
    End Property
    ''' <summary>
    ''' A new definition starts with an empty filter object, so callers can add filter values
    ''' without creating one first.
    ''' </summary>
    <XmlElement("filter")> Public Property Filter() As ReportFilter
        Get
            Return mobjFilter
        End Get
        Set(ByVal value As ReportFilter)
            mobjFilter = value
        End Set
    End Property
    ''' <summary>
    ''' Same copy-out and clear-and-refill pattern as VerticalGroupByColumns; IdentifierColumn below
    ''' is stored separately under its own element.
    ''' </summary>
    <XmlArray("identifiercolumns"), XmlArrayItem("column")> Public Property IdentifierColumns() As ReportColumn()
        Get
            Return mlstIdentifierColumns.ToArray
        End Get
        Set(ByVal value As ReportColumn())
            mlstIdentifierColumns.Clear()
            For Each objColumn As ReportColumn In value
                mlstIdentifierColumns.Add(objColumn)
            Next
        End Set
    End Property
    <XmlElement("identifiercol")> Public Property IdentifierColumn() As ReportColumn
        Get
            Return mobjIdentifierCol
        End Get
        Set(ByVal value As ReportColumn)
            mobjIdentifierCol = value
        End Set
    End Property
    <XmlArray("leftcolumns"), XmlArrayItem("column")> Public Property LeftColumns() As ReportColumn()
        Get
            Return mlstLeftColumns.ToArray
        End Get
        Set(ByVal value As ReportColumn())
            mlstLeftColumns.Clear()
            For Each objColumn As ReportColumn In value
                mlstLeftColumns.Add(objColumn)
            Next
        End Set
    End Property
    <XmlArrayItem("column"), XmlArray("datacolumns")> Public Property MeasureColumns() As ReportColumn()
        Get
            Return mlstMeasureColumns.ToArray
        End Get
        Set(ByVal value As ReportColumn())
            mlstMeasureColumns.Clear()
            For Each objColumn As ReportColumn In value
                mlstMeasureColumns.Add(objColumn)
            Next
        End Set
    End Property
    ''' <summary>
    ''' Header, footer, page field, horizontal grouping and switchboard start as Nothing and stay so
    ''' unless assigned or loaded; XmlSerializer writes no element for a null reference.
    ''' </summary>
    <XmlElement("header")> Public Property HeaderRegion() As ReportRegion
        Get
            Return mobjHeaderRegion
        End Get
        Set(ByVal value As ReportRegion)
            mobjHeaderRegion = value
        End Set
    End Property
    <XmlElement("footer")> Public Property FooterRegion() As ReportRegion
        Get
            Return mobjFooterRegion
        End Get
        Set(ByVal value As ReportRegion)
            mobjFooterRegion = value
        End Set
    End Property
    <XmlArray("customgroupings"), XmlArrayItem("group")> Public Property CustomGroupOrderItems() As ReportGroupOrderItem()
        Get
            Return mlstCustomGroupOrderItems.ToArray
        End Get
        Set(ByVal value As ReportGroupOrderItem())
            mlstCustomGroupOrderItems.Clear()
            For Each objItem As ReportGroupOrderItem In value
                mlstCustomGroupOrderItems.Add(objItem)
            Next
        End Set
    End Property
    <XmlElement("columnswitchboard")> Public Property ColumnSwitchBoard() As ColumnSwitchBoard
        Get
            Return mobjColSwitchBoard
        End Get
        Set(ByVal value As ColumnSwitchBoard)
            mobjColSwitchBoard = value
        End Set
    End Property
    <XmlArrayItem("variable"), XmlArray("variables")> Public Property Variables() As ReportVariable()
        Get
            Return mlstVariables.ToArray
        End Get
        Set(ByVal value As ReportVariable())
            mlstVariables.Clear()
            For Each objMod As ReportVariable In value
                mlstVariables.Add(objMod)
            Next
        End Set
    End Property
    <XmlElement("modifyrow")> Public Property ModifyRow As ReportModifyRow
        Get
            Return mobjModifyRow
        End Get
        Set(value As ReportModifyRow)
            mobjModifyRow = value
        End Set
    End Property
    <XmlElement("reportingtreename")> Public Property ReportingTreeName As String
        Get
            Return mstrReportingTreeName
        End Get
        Set(value As String)
            mstrReportingTreeName = value
        End Set
    End Property
    ''' <summary>
    ''' Only XmlArray is given, so each row is written under the serializer's default item element
    ''' name, which comes from the item type name.
    ''' </summary>
    <XmlArray("customrows")> Public Property CustomRows() As ReportCustomRow()
        Get
            Return mlstCustomRows.ToArray
        End Get
        Set(ByVal value As ReportCustomRow())
            mlstCustomRows.Clear()
            For Each objMod As ReportCustomRow In value
                mlstCustomRows.Add(objMod)
            Next
        End Set
    End Property
    ''' <summary>
    ''' No duplicate check is made here; PreSaveAssertions only rejects a name that appears in both
    ''' the left and measure lists.
    ''' </summary>
    Public Sub AddLeftColumn(ByVal leftColumn As ReportColumn)
        mlstLeftColumns.Add(leftColumn)
    End Sub
    ''' <summary>
    ''' Matches by Name, not by reference, and removes only the first column with that name; throws
    ''' when no column matches.
    ''' </summary>
    Public Sub DeleteLeftColumn(ByVal leftColumnToRemove As ReportColumn)
        Dim objColumnToDelete As ReportColumn = Nothing
        For Each objColumn As ReportColumn In mlstLeftColumns
            If objColumn.Name = leftColumnToRemove.Name Then
                objColumnToDelete = objColumn
                Exit For
            End If
        Next
        If objColumnToDelete Is Nothing Then Throw New Exception("Data column to delete not found")
        mlstLeftColumns.Remove(objColumnToDelete)
    End Sub
    Public Sub AddMeasureColumn(ByVal measureColumn As ReportColumn)
        mlstMeasureColumns.Add(measureColumn)
    End Sub
    ''' <summary>
    ''' Puts the new column at the reference column's current index, shifting it and later columns
    ''' right: with [A, B, C] and reference B, inserting X gives [A, X, B, C]. If the reference is
    ''' absent, IndexOf returns -1 and Insert throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub InsertMeasureColumnBefore(ByVal measureColumnToInsert As ReportColumn, ByVal measureColumnToInsertBefore As ReportColumn)
        mlstMeasureColumns.Insert(mlstMeasureColumns.IndexOf(measureColumnToInsertBefore), measureColumnToInsert)
    End Sub
    ''' <summary>
    ''' Same name-based lookup as DeleteLeftColumn, applied to the measure list.
    ''' </summary>
    Public Sub DeleteMeasureColumn(ByVal measureColumnToRemove As ReportColumn)
        Dim objColumnToDelete As ReportColumn = Nothing
        For Each objColumn As ReportColumn In mlstMeasureColumns
            If objColumn.Name = measureColumnToRemove.Name Then
                objColumnToDelete = objColumn
                Exit For
            End If
        Next
        If objColumnToDelete Is Nothing Then Throw New Exception("Data column to delete not found")
        mlstMeasureColumns.Remove(objColumnToDelete)
    End Sub
    Public Sub AddIdentifierColumn(ByVal idColumn As ReportColumn)
        mlstIdentifierColumns.Add(idColumn)
    End Sub
    ''' <summary>
    ''' Unlike the name-based deletes, this and the other Remove-based deletes find the item through
    ''' List.Remove, which uses Equals, remove only the first match, and do nothing when the item is
    ''' absent.
    ''' </summary>
    Public Sub DeleteIdentifierColumn(ByVal idColumn As ReportColumn)
        mlstIdentifierColumns.Remove(idColumn)
    End Sub
    Public Sub AddGroupByColumn(ByVal groupByColumn As ReportColumn)
        mlstVerticalGroupByCols.Add(groupByColumn)
    End Sub
    Public Sub DeleteGroupByColumn(ByVal groupByColumn As ReportColumn)
        mlstVerticalGroupByCols.Remove(groupByColumn)
    End Sub
    Public Sub AddCustomGroupOrderItem(ByVal groupOrderItem As ReportGroupOrderItem)
        mlstCustomGroupOrderItems.Add(groupOrderItem)
    End Sub
    ''' <summary>
    ''' Same index-based insertion as InsertMeasureColumnBefore, with the same exception when the
    ''' reference item is not in the list.
    ''' </summary>
    Public Sub InsertCustomGroupOrderItemBefore(ByVal groupOrderItemToInsert As ReportGroupOrderItem, ByVal groupOrderItemToInsertBefore As ReportGroupOrderItem)
        mlstCustomGroupOrderItems.Insert(mlstCustomGroupOrderItems.IndexOf(groupOrderItemToInsertBefore), groupOrderItemToInsert)
    End Sub
    Public Sub DeleteGroupOrderItem(ByVal groupOrderItemToRemove As ReportGroupOrderItem)
        mlstCustomGroupOrderItems.Remove(groupOrderItemToRemove)
    End Sub
    Public Sub AddVariable(ByVal reportVariable As ReportVariable)
        mlstVariables.Add(reportVariable)
    End Sub
    Public Sub DeleteVariable(ByVal reportVariableToRemove As ReportVariable)
        mlstVariables.Remove(reportVariableToRemove)
    End Sub
    Public Sub AddCustomRow(ByVal customRow As ReportCustomRow)
        mlstCustomRows.Add(customRow)
    End Sub
    Public Sub DeleteCustomRow(ByVal customRow As ReportCustomRow)
        mlstCustomRows.Remove(customRow)
    End Sub
    ''' <summary>
    ''' Builds a blank custom row shaped to the current columns. It is not added to CustomRows; pass
    ''' it to AddCustomRow for that.
    ''' </summary>
    Public Function GetNewCustomRow() As ReportCustomRow
        Dim objCustomRow As New ReportCustomRow

        Dim objRowColValue As ReportCustomRowColumnValue
        For Each objLeftColumn As ReportColumn In LeftColumns
            objRowColValue = New ReportCustomRowColumnValue
            objRowColValue.ColumnName = objLeftColumn.Name
            ' Left columns get data-type values, while measure columns below get calc-type values,
            ' each starting as an empty string.
            objRowColValue.Type = ReportCustomRowColumnValue.ValueType.data
            objRowColValue.Value = ""
            objCustomRow.AddLeftColumnValue(objRowColValue)
        Next

        For Each objMeasureColumn As ReportColumn In MeasureColumns
            ' Spacer columns get no value, so a row can hold fewer measure values than
            ' MeasureColumns has entries: measure columns X, spacer, Y give two values, for X and
            ' Y.
            If objMeasureColumn.Type <> ReportColumn.ReportColumnType.spacer Then
                objRowColValue = New ReportCustomRowColumnValue
                objRowColValue.Type = ReportCustomRowColumnValue.ValueType.calc
                objRowColValue.ColumnName = objMeasureColumn.Name
                objRowColValue.Value = ""
                objCustomRow.AddMeasureColumnValue(objRowColValue)
            End If
        Next
        Return objCustomRow
    End Function
    ''' <summary>
    ''' StreamWriter creates or overwrites the file and writes UTF-8; the root element is named
    ''' report through the XmlRoot attribute.
    ''' </summary>
    Public Sub SaveToFile(ByVal definitionFile As String)
        Dim objSerialiser As New XmlSerializer(GetType(ReportDefinition))
        Dim objStreamWriter As New StreamWriter(definitionFile)
        objSerialiser.Serialize(objStreamWriter, Me)
        objStreamWriter.Close()
    End Sub
    ''' <summary>
    ''' Compares every left column with every measure column by name: left [Region, Product] with
    ''' measures [Sales, Product] throws for Product.
    ''' </summary>
    Private Sub PreSaveAssertions()
        ' You cannot have the same column appear in left and measure data columns

        For Each objLeftColumn As ReportColumn In Me.LeftColumns
            For Each objMeasureColumn As ReportColumn In Me.MeasureColumns
                If objLeftColumn.Name = objMeasureColumn.Name Then
                    Throw New ColumnInReportLeftAndMeasureColumnsException(objLeftColumn.Name)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' The workbook is typed as Object, so the CustomXMLParts and part members used below are
    ''' resolved by late binding at run time.
    ''' </summary>
    Public Sub SaveToWorkbook(ByVal workbook As Object)
        ' Checks run first, so an invalid definition throws before the workbook's existing saved
        ' part is touched.
        Me.PreSaveAssertions()

        Dim objSerialiser As New XmlSerializer(GetType(ReportDefinition))
        Dim objStringWriter As New StringWriter

        ' Reading Me.ID here generates and caches the default ID if none was set, so the lookup
        ' and the saved XML use the same id.
        Dim objCustomXMLPart As Object = GetCustomXMLPartForSerialisedXLBIObject(workbook, Me.ID)
        ' Serializing before deleting means a serialization failure leaves the previously saved
        ' part in place.
        objSerialiser.Serialize(objStringWriter, Me)
        If objCustomXMLPart IsNot Nothing Then objCustomXMLPart.Delete()
        ' The part found for this ID was deleted above, so a re-save replaces the earlier copy
        ' instead of adding a second one.
        workbook.CustomXMLParts.Add(objStringWriter.ToString)

        objStringWriter.Close()
    End Sub
    ''' <summary>
    ''' Deserializes into a separate instance and copies each property onto Me, so code holding a
    ''' reference to this object sees the loaded report.
    ''' </summary>
    Private Sub LoadFromString(ByVal xmlString As String)
        Dim objSerialiser As New XmlSerializer(GetType(ReportDefinition))
        Dim objStringReader As New StringReader(xmlString)
        ' Deserialize returns Object and is assigned through implicit conversion. Reading the
        ' loaded object's ID below generates one from its name when the XML had no id attribute.
        Dim objLoadedReport As ReportDefinition = objSerialiser.Deserialize(objStringReader)

        ' Clean up 
        objStringReader.Close()

        ' Copy all properties over from the loaded object
        Me.ID = objLoadedReport.ID
        Me.Name = objLoadedReport.Name
        ' Array properties pass through their setters, so the loaded items are copied into Me's
        ' own lists instead of replacing the list objects.
        Me.CustomGroupOrderItems = objLoadedReport.CustomGroupOrderItems
        Me.Filter = objLoadedReport.Filter
        Me.PageField = objLoadedReport.PageField
        Me.HorizontalGroupByColumn = objLoadedReport.HorizontalGroupByColumn
        Me.Font = objLoadedReport.Font
        Me.GroupDataBlockStyle = objLoadedReport.GroupDataBlockStyle
        Me.GroupSubtotalStyle = objLoadedReport.GroupSubtotalStyle
        Me.IdentifierColumn = objLoadedReport.IdentifierColumn
        Me.LeftColumns = objLoadedReport.LeftColumns
        Me.MeasureColsStyle = objLoadedReport.MeasureColsStyle
        Me.MeasureColumns = objLoadedReport.MeasureColumns
        Me.ColumnSwitchBoard = objLoadedReport.ColumnSwitchBoard
        Me.Variables = objLoadedReport.Variables
        Me.ModifyRow = objLoadedReport.ModifyRow
        Me.CustomRows = objLoadedReport.CustomRows
        Me.IdentifierColumns = objLoadedReport.IdentifierColumns
        Me.VerticalGroupByColumns = objLoadedReport.VerticalGroupByColumns
        Me.HeaderRegion = objLoadedReport.HeaderRegion
        Me.FooterRegion = objLoadedReport.FooterRegion
        Me.DefaultMeasureColsNumberFormat = objLoadedReport.DefaultMeasureColsNumberFormat
        Me.ReportHeading = objLoadedReport.ReportHeading
        Me.ReportHeadingStyle = objLoadedReport.ReportHeadingStyle
        Me.ReportingTreeName = objLoadedReport.ReportingTreeName
    End Sub
    ''' <summary>
    ''' Builds the key the ID getter would produce for that name, matching reports saved under their
    ''' generated ID. When no part is returned, the current object is left unchanged.
    ''' </summary>
    Public Sub LoadFromWorkbook(ByVal workbook As Object, ByVal reportName As String)
        Dim objCustomXMLPart As Object = GetCustomXMLPartForSerialisedXLBIObject(workbook, BASE_ID & "|" & reportName)
        ' XML is read late-bound from the part and fed through the same path as file loading.
        If objCustomXMLPart IsNot Nothing Then LoadFromString(objCustomXMLPart.XML)
    End Sub
    Public Sub LoadFromFile(ByVal definitionFile As String)
        ' Reads the whole file into memory and deserializes it exactly like a workbook part.
        LoadFromString(File.ReadAllText(definitionFile))
    End Sub
End Class
''' <summary>
''' Pairs the name of the column to filter with its list of filter values; the list follows the same
''' copy-out, refill-on-set pattern as the report's lists.
''' </summary>
Public Class ReportFilter
    Private mstrColToFilter As String
    Private mlstFilterValues As New List(Of ReportFilterValue)
    <XmlAttribute("column")> Public Property FilterColumn() As String
        Get
            Return mstrColToFilter
        End Get
        Set(ByVal value As String)
            mstrColToFilter = value
        End Set
    End Property
    <XmlArray("filtervalues"), XmlArrayItem("filtervalue")> Public Property FilterValues() As ReportFilterValue()
        Get
            Return mlstFilterValues.ToArray
        End Get
        Set(ByVal value As ReportFilterValue())
            mlstFilterValues.Clear()
            For Each objFilterValue As ReportFilterValue In value
                mlstFilterValues.Add(objFilterValue)
            Next
        End Set
    End Property
    Public Sub AddFilterValue(ByVal filterValue As ReportFilterValue)
        mlstFilterValues.Add(filterValue)
    End Sub
    ''' <summary>
    ''' Uses List.Remove, so matching relies on Equals and an absent value is ignored.
    ''' </summary>
    Public Sub DeleteFilterValue(ByVal filterValue As ReportFilterValue)
        mlstFilterValues.Remove(filterValue)
    End Sub
End Class
''' <summary>
''' Wraps one filter value so it serializes as a value attribute on each filtervalue element.
''' </summary>
Public Class ReportFilterValue
    Private mstrValue As String
    <XmlAttribute("value")> Public Property Value() As String
        Get
            Return mstrValue
        End Get
        Set(ByVal value As String)
            mstrValue = value
        End Set
    End Property
End Class
''' <summary>
''' One entry in a custom grouping order, saved with its id, type and optional number format.
''' </summary>
Public Class ReportGroupOrderItem

    ''' <summary>
    ''' Values start at 1, so an uninitialised field of this type (0) is not a named member; the
    ''' constructor sets normal to avoid that.
    ''' </summary>
    Public Enum ReportGroupType
        normal = 1
        spacer = 2
    End Enum

    Private mstrID As String
    Private mstrName As String

    Private mGroupType As ReportGroupType
    Private mstrCustomNumberFormat As String

    <XmlAttribute("id")> Public Property ID As String
        Get
            Return mstrID
        End Get
        Set(ByVal value As String)
            mstrID = value
        End Set
    End Property
    <XmlAttribute("type")> Public Property Type As ReportGroupType
        Get
            Return mGroupType
        End Get
        Set(value As ReportGroupType)
            mGroupType = value
        End Set
    End Property
    <XmlAttribute("customnumberformat")> Public Property CustomNumberFormat As String
        Get
            Return mstrCustomNumberFormat
        End Get
        Set(value As String)
            mstrCustomNumberFormat = value
        End Set
    End Property
    ''' <summary>
    ''' XmlIgnore keeps Name out of the XML, so after loading it is Nothing until code sets it.
    ''' </summary>
    <XmlIgnore()> Public Property Name As String
        Get
            Return mstrName
        End Get
        Set(ByVal Value As String)
            mstrName = Value
        End Set
    End Property
    ''' <summary>
    ''' Gives new items, and deserialized items whose XML lacks a type attribute, the normal type.
    ''' </summary>
    Sub New()
        Me.Type = ReportGroupType.normal
    End Sub
End Class
