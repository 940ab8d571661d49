' Holds four strings that XmlSerializer reads and writes as attributes of one element, each under
' the lowercase name in its XmlAttribute; properties only pass values through to private fields.
Imports System.Xml.Serialization

Public Class ModifyCell

    Private mstrUPDATEColumnName As String
    ''' <summary>
    ''' The serialized form uses this attribute string, so renaming the property keeps existing XML
    ''' readable while editing the string breaks it.
    ''' </summary>
    <XmlAttribute("updatecolumnname")>
    Public Property UPDATEColumnName As String
        Get
            Return mstrUPDATEColumnName
        End Get
        Set(value As String)
            mstrUPDATEColumnName = value
        End Set
    End Property

    Private mstrSETValue As String
    <XmlAttribute("setvalue")>
    Public Property SETValue As String
        Get
            Return mstrSETValue
        End Get
        Set(value As String)
            mstrSETValue = value
        End Set
    End Property

    Private mstrWHEREColumnName As String
    <XmlAttribute("wherecolumnname")>
    Public Property WHEREColumnName As String
        Get
            Return mstrWHEREColumnName
        End Get
        Set(value As String)
            mstrWHEREColumnName = value
        End Set
    End Property

    Private mstrWHEREColumnValue As String
    ''' <summary>
    ''' Left Nothing, this attribute is omitted when serialized.
    ''' </summary>
    <XmlAttribute("wherecolumnvalue")>
    Public Property WHEREColumnValue As String
        Get
            Return mstrWHEREColumnValue
        End Get
        Set(value As String)
            mstrWHEREColumnValue = value
        End Set
    End Property
End Class
