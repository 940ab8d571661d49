' Serializable description of one switch: a name, and the report columns it turns on, written as a
' "switchoncolumns" element with one "column" child each.
Imports System.Xml.Serialization

Public Class ColumnsSwitch
    Private mstrName As String
    Private marrColumnsToSwitchOn As ReportColumn()

    <XmlAttribute("name")>
    Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    <XmlArray("switchoncolumns"), XmlArrayItem("column")>
    Public Property SwitchOnColumns() As ReportColumn()
        Get
            Return marrColumnsToSwitchOn
        End Get
        Set(ByVal value As ReportColumn())
            marrColumnsToSwitchOn = value
        End Set
    End Property

End Class
