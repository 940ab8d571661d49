Imports System.Xml.Serialization


<XmlRoot("column")> _
Public Class StaticColumn
    Inherits ColumnBase

    ''' <summary>
    ''' NO LONGER USED - UNIQUE IDENTIFICATION IS DONE BY HiddenCalcRowEO in co-ordination with a StaticColumn
    ''' </summary>
    Private mstrNameRange As String


    Friend Sub New()
        MyBase.New()
    End Sub

End Class
