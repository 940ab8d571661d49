' Holds a named set of column switches for XML serialization, together with a flag for hiding
' columns that are switched off.
Imports System.Xml.Serialization

Public Class ColumnSwitchBoard
       Private mstrName As String
       Private mblnHideSwitchedOff As Boolean
       Private marrSwitches As ColumnsSwitch()

       <XmlAttribute("name")>
       Public Property Name() As String
           Get
               Return mstrName
           End Get
           Set(ByVal value As String)
               mstrName = value
           End Set
       End Property
       <XmlAttribute("hideswitchedoffcolumns")>
       Public Property HideSwitchedOffColumns() As Boolean
           Get
               Return mblnHideSwitchedOff
           End Get
           Set(ByVal value As Boolean)
               mblnHideSwitchedOff = value
           End Set
       End Property

       <XmlArray("switches"), XmlArrayItem("switch")>
       Public Property Switches() As ColumnsSwitch()
           Get
               Return marrSwitches
           End Get
           Set(ByVal value As ColumnsSwitch())
               marrSwitches = value
           End Set
       End Property

       ''' <summary>
       ''' Each call grows the array by one element, copying it with ReDim Preserve, and a Nothing
       ''' array starts with a single element.
       ''' </summary>
       Public Sub AddSwitch(switch As ColumnsSwitch)
           If (marrSwitches Is Nothing) Then
               ReDim marrSwitches(0)
           Else
               ReDim Preserve marrSwitches(UBound(marrSwitches) + 1)
           End If
           marrSwitches(UBound(marrSwitches)) = switch
       End Sub

       ''' <summary>
       ''' Except removes every entry equal to the given switch. Because it is a set operation, it
       ''' also reduces any repeated remaining entries to one.
       ''' </summary>
       Public Sub DeleteSwitch(switch As ColumnsSwitch)
           Dim filterLIst As New List(Of ColumnsSwitch)
           filterLIst.Add(switch)

           marrSwitches = marrSwitches.Except(filterLIst).ToArray()
       End Sub

   End Class
