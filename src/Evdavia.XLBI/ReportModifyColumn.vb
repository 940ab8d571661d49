Imports System.Xml.Serialization

''' <summary>
''' A Report Modify Column is a simple class to provide information about a column modification instruction whereby a column is set to a particular value.
''' </summary>
''' <remarks>This class allows for type independence in deciding what column value to set. Utlimately when the modification of the report is applied, the value is set
''' to the column, but type specific logic (i.e. the type of its data field) can optionally be executed to determine if the value needs to be treated as a string or cast
''' to a number.</remarks>

Public Class ReportModifyColumn

    ''' <summary>
    ''' Serialized as the "name" attribute. Renaming the attribute would stop existing templates
    ''' from reading back.
    ''' </summary>
    Private mstrColNameToModify As String
    ''' <summary>
    ''' Held as text whatever the target column's type, and serialized as the "value" attribute. Any
    ''' conversion is left to the code that applies the modification.
    ''' </summary>
    Private mstrColValue As String

    ''' <summary>
    ''' The name of the column to modify
    ''' </summary>
    ''' <value>String value ie "FAX Number"</value>
    ''' <remarks>If the column name is based on another name (ie copy format of "Our Number" to "Your Number"), then "{ColumnName}" can be used in the Value.</remarks>
    ''' <seealso cref="Value"></seealso>
    <XmlAttribute("name")> _
        Public Property ColumnNameToModify() As String
        Get
            Return mstrColNameToModify
        End Get
        Set(ByVal value As String)
            mstrColNameToModify = value
            End Set
    End Property
    ''' <summary>
    ''' The value to set the column to
    ''' </summary>
    ''' <value>New value for the column</value>
    ''' <remarks>Since this is an attribute, even number are &quot;string&quot; and can be cast accordingly.  In the case of a Selection Source Item source, an ID can be set
    ''' to the column so when the template is applied, every row of the Selection Source Item takes the corresponding attribute values.  Also, a {ColumnName} symbol
    ''' can be used to prefix the original column value (i.e. {ColumnName}X will take the column and put an X in front of it).</remarks>
    ''' <seealso cref="ColumnNameToModify"></seealso>

    <XmlAttribute("value")> _
    Public Property Value() As String
        Get
            Return mstrColValue
        End Get
        Set(ByVal value As String)
            mstrColValue = value
        End Set
    End Property
End Class
