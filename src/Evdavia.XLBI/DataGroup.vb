Imports System.Xml.Serialization

''' <summary>
''' A row group for data items. Its type defaults to "data" and is written as the "type"
''' attribute.
''' </summary>
Public Class DataGroup
    Inherits RowGroupBase

    Private mstrName As String
    ''' <summary>
    ''' Serialized unless changed, so a deserialized item without a "type" attribute keeps
    ''' "data".
    ''' </summary>
    Private mstrType As String = "data"
    Private mblnSwitchSign As Boolean		'Values in this data item are stored the other way around to that of the report
    '. This is usually used to show undefined amounts in a Databook

    <XmlAttribute("name")>
    Public Property Name() As String
        Get
            Return mstrName
        End Get
        Set(ByVal value As String)
            mstrName = value
        End Set
    End Property

    <XmlAttribute("switchsign")>
    Public Property SwitchSign() As Boolean
        Get
            Return mblnSwitchSign
        End Get
        Set(ByVal value As Boolean)
            mblnSwitchSign = value
        End Set
    End Property
    <XmlAttribute("type")>
    Public Property Type() As String
        Get
            Return mstrType
        End Get
        Set(ByVal value As String)
            mstrType = value
        End Set
    End Property
End Class
