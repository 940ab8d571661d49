Imports System.Xml, System.Xml.Serialization

''' <summary>
''' The ReportTreeInfo object encapsulates what information is to be used when Excel users enable the designer mode and treeview column view in an Evdavia template
''' generated Excel workbook. The treeview column displays a list of columns which can be dragged and who in turn have information about the column and a mechanism to specify
''' various filter and matching criteria. When an Excel workbook is first saved, the developers can specify four pieces of information that are saved as
''' part of the tree view meta information about the template: the column to match, the Column to apply the match rule to, a column to simply
''' filter for value, the set of other columns to display, and the column to describe an account.
''' </summary>
''' <remarks>There is only one instance of a ReportTreeInfo object per Excel workbook.</remarks>
<XmlRoot("reporttreeinfo")> _
Public Class ReportTreeInfo
    Private mstrColumnToDescribeAccount As String
    Private mstrColumnToApplyMatchRuleTo As String
    Private marrOtherDisplayColumnsInDesignMode() As String
    Private mstrColumnToSimpleFilterForValue As String
    ''' <summary>
    ''' Set only by the workbook constructors. Save depends on it, so an instance made with the
    ''' parameterless constructor cannot be saved.
    ''' </summary>
    Private mobjWB As Object

    ''' <summary>
    ''' This identifier is both the lookup key for the workbook's tree-info part and the id
    ''' attribute written into it.
    ''' </summary>
    Protected Friend Const REPORTTREEINFO_IDENTIFIER = "eedf42cb-2920-4820-9b7f-3602373a89db"
    ''' <summary>
    ''' The identifier of the report tree information (always the constant identifier)
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <XmlAttribute("id")> _
    Public Property ID() As String
        Get
            ' The empty setter is required because XmlSerializer only writes public properties
            ' that can be both read and set; without it "id" would disappear from the XML. Any
            ' stored id is discarded on load.
            Return REPORTTREEINFO_IDENTIFIER
        End Get
        Set(ByVal value As String)
            'Not settable  - use constant
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the name of the Column to Apply Match Rule to
    ''' </summary>
    ''' <value>String representing column name to set</value>
    ''' <remarks></remarks>
    <XmlAttribute("columntoapplymatchruleto")> _
    Public Property ColumnToApplyMatchRuleTo() As String
        Get
            Return mstrColumnToApplyMatchRuleTo
        End Get
        Set(ByVal value As String)
            mstrColumnToApplyMatchRuleTo = value
        End Set
    End Property
    ''' <summary>
    ''' Name of the column whose value will be used to describe a Target Account unique by ID.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Target Account is usually a unique description, ie "Revenue"</remarks>
    <XmlAttribute("ColumnToDescribeAccount")> _
   Public Property ColumnToDescribeAccount() As String
        Get
            Return mstrColumnToDescribeAccount
        End Get
        Set(ByVal value As String)
            mstrColumnToDescribeAccount = value
        End Set
    End Property
    ''' <summary>
    ''' An array of strings that represent columns to be shown to users on top of the simple filter and apply match rule 
    ''' </summary>
    ''' <value>Array of column names to set value to</value>
    ''' <remarks>This is a simple setter for other display columns, that also is persisted into XML</remarks>

    <XmlArray("otherdisplaycolumns"), XmlArrayItem("otherdisplaycolumn")> _
    Public Property OtherDisplayColumnsInDesignMode() As String()
        Get
            ' Returns and stores the array itself, not a copy, so callers share it with this
            ' object.
            Return marrOtherDisplayColumnsInDesignMode
        End Get
        Set(ByVal value As String())
            marrOtherDisplayColumnsInDesignMode = value
        End Set
    End Property


    ''' <summary>
    ''' The column used to return only value applied to it - acting as a quick and dirty simple filter for value advanced filter
    ''' </summary>
    ''' <value></value>
    ''' <remarks>Sample value can be Description.</remarks>
    ''' <seealso cref="ColumnToDescribeAccount"></seealso>

    <XmlAttribute("columntosimplefilterforvalue")> _
    Public Property ColumnToSimpleFilterForValue() As String
        Get
            Return mstrColumnToSimpleFilterForValue
        End Get
        Set(ByVal value As String)
            mstrColumnToSimpleFilterForValue = value
        End Set
    End Property
    ''' <summary>
    ''' Default constructor for serialisation. 
    ''' </summary>
    ''' <remarks>Because of the serialization, there's a default constructor
    ''' and we never call the ReportTreeInfo() constructor directly from a consuming template.</remarks>

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the treeview information for the given workbook.
    ''' </summary>
    ''' <param name="workBook">WorkBook type variable (so will work both with XL and code stubs)</param>
    ''' <remarks>This can be called many times from a consuming template - it creates an instance each time</remarks>
    Public Sub New(ByVal workBook)

        Dim obj As Object

        ' Reads any tree-info already stored in the workbook. When none is found, the properties
        ' stay Nothing.
        obj = GetCustomXMLPartForSerialisedXLBIObject(workBook, ID)
        If Not obj Is Nothing Then
            LoadFromString(obj.XML)
        End If

        ' Kept for Save, which writes back into the same workbook.
        mobjWB = workBook

    End Sub
    ''' <summary>
    ''' Creates a report tree information object. Use to configure values for the work book
    ''' </summary>
    ''' <param name="workBook">WorkBook type variable (so will work both with the XL and code stubs)</param>
    ''' <param name="ColumnToApplyMatchRuleTo">A string representing the column to match for a rule</param>
    ''' <param name="ColumnToSimpleFilterForValue">A string representing the column to filter for a simple filter</param>
    ''' <param name="OtherDisplayColumnsInDesignMode">An array of strings representing the array of other columns to display in designer mode</param>
    ''' <param name="ColumnToDescribeAccount">A string representing the column to display to use in lieu of Account ID as a target account</param>
    ''' <remarks>ColumnToDescribeAccount, similar to the other columns, is persisted to XML.</remarks>
    ''' <seealso cref="ColumnToDescribeAccount"></seealso>

    Public Sub New(ByVal workBook As Object, ByVal ColumnToApplyMatchRuleTo As String, ByVal ColumnToSimpleFilterForValue _
                     As String, ByVal OtherDisplayColumnsInDesignMode() As String, ByVal ColumnToDescribeAccount As String)

        Me.ColumnToApplyMatchRuleTo = ColumnToApplyMatchRuleTo
        Me.ColumnToSimpleFilterForValue = ColumnToSimpleFilterForValue
        Me.OtherDisplayColumnsInDesignMode = OtherDisplayColumnsInDesignMode
        Me.ColumnToDescribeAccount = ColumnToDescribeAccount

        mobjWB = workBook

    End Sub
    ''' <summary>
    ''' Loads the properties of this object from a ReportTreeInfo serialised as an XML string.
    ''' </summary>
    ''' <param name="xmlString">String of ReportTreeInfo serialised in valid XML</param>
    ''' <remarks>Simply sets properties based on the XML in <paramref name="xmlString"></paramref></remarks>

    Private Sub LoadFromString(ByVal xmlString As String)

        Dim str As System.IO.StringReader
        Dim serializer As XmlSerializer
        Dim rti As ReportTreeInfo

        ' XmlSerializer cannot fill an existing object, so a second instance is read and its
        ' values are copied onto this one.
        serializer = New XmlSerializer(Me.GetType())
        str = New System.IO.StringReader(xmlString)
        ' The XML must have a "reporttreeinfo" root; otherwise Deserialize throws
        ' InvalidOperationException.
        rti = CType(serializer.Deserialize(str), ReportTreeInfo)
        str.Close()

        Me.ID = rti.ID
        Me.ColumnToApplyMatchRuleTo = rti.ColumnToApplyMatchRuleTo
        Me.ColumnToSimpleFilterForValue = rti.ColumnToSimpleFilterForValue
        Me.OtherDisplayColumnsInDesignMode = rti.OtherDisplayColumnsInDesignMode
        Me.ColumnToDescribeAccount = rti.ColumnToDescribeAccount

    End Sub
    ''' <summary>
    ''' Saves the report tree information object back to the workbook instance.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()

        Dim serializer As System.Xml.Serialization.XmlSerializer
        Dim str As System.IO.StringWriter
        Dim obj As Object

        serializer = New System.Xml.Serialization.XmlSerializer(Me.GetType())
        str = New System.IO.StringWriter()

        obj = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, ID)
        ' Serializing before the old part is deleted means a serialization error leaves the stored
        ' part in place.
        serializer.Serialize(str, Me)
        If Not obj Is Nothing Then
            obj.Delete()
        End If
        ' Together with the delete above, this replaces the stored part instead of adding a second
        ' one.
        mobjWB.CustomXMLParts.Add(str.ToString)

        str.Close()

    End Sub

End Class
Public Class NoXMLReportInfoException
    Inherits Exception
End Class
