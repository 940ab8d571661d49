' Stand-in for Office's CustomXMLParts, CustomXMLPart and CustomXMLNode objects (Excel's COM object
' model). The parts are kept in the .xlsx package as customXml/itemN.xml parts of the workbook, as
' Excel keeps them, written and read with DocumentFormat.OpenXml.
Public Class CustomXMLParts
    Private ReadOnly mParts As New List(Of CustomXMLPart)

    Public ReadOnly Property Count As Integer
        Get
            Return mParts.Count
        End Get
    End Property

    Friend ReadOnly Property Item(Index As Integer) As CustomXMLPart
        Get
            Return mParts(Index - 1)
        End Get
    End Property

    ''' <summary>Adds a part holding XML, which must be a well-formed document.</summary>
    Public Function Add(XML As String) As CustomXMLPart
        Dim doc As New XmlDocument()
        doc.LoadXml(XML)
        If TypeOf doc.FirstChild Is XmlDeclaration Then doc.RemoveChild(doc.FirstChild)
        Dim part As New CustomXMLPart(mParts, doc)
        mParts.Add(part)
        Return part
    End Function

    Friend Sub Load(path As String)
        Using package = SpreadsheetDocument.Open(path, False)
            For Each stored In package.WorkbookPart.CustomXmlParts
                Using stream = stored.GetStream()
                    Add(New IO.StreamReader(stream).ReadToEnd())
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Replaces the custom XML parts of the saved package with these.</summary>
    Friend Sub Save(package As SpreadsheetDocument)
        Dim book = package.WorkbookPart
        book.DeleteParts(book.CustomXmlParts.ToList())
        For Each part In mParts
            Using stream = book.AddCustomXmlPart(CustomXmlPartType.CustomXml).GetStream(IO.FileMode.Create)
                part.Document.Save(stream)
            End Using
        Next
    End Sub
End Class

Public Class CustomXMLPart
    Private ReadOnly mParts As List(Of CustomXMLPart)
    Friend ReadOnly Document As XmlDocument

    Friend Sub New(parts As List(Of CustomXMLPart), doc As XmlDocument)
        mParts = parts
        Document = doc
    End Sub

    Public ReadOnly Property XML As String
        Get
            Return Document.OuterXml
        End Get
    End Property

    Public ReadOnly Property DocumentElement As CustomXMLNode
        Get
            Return New CustomXMLNode(Document.DocumentElement)
        End Get
    End Property

    Public Sub Delete()
        mParts.Remove(Me)
    End Sub
End Class

''' <summary>An element or an attribute of a part.</summary>
Public Class CustomXMLNode
    Private ReadOnly mNode As XmlNode

    Friend Sub New(node As XmlNode)
        mNode = node
    End Sub

    Public ReadOnly Property Attributes As CustomXMLNodes
        Get
            Return New CustomXMLNodes(mNode.Attributes.Count)
        End Get
    End Property

    ''' <summary>The attribute at 1-based Index; 004 asks for it through Type.InvokeMember.</summary>
    Public ReadOnly Property Attributes(Index As Integer) As CustomXMLNode
        Get
            Return New CustomXMLNode(mNode.Attributes(Index - 1))
        End Get
    End Property

    ''' <summary>The name without its prefix.</summary>
    Public ReadOnly Property BaseName As String
        Get
            Return mNode.LocalName
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return mNode.InnerText
        End Get
    End Property
End Class

Public Class CustomXMLNodes
    Friend Sub New(count As Integer)
        Me.Count = count
    End Sub

    Public ReadOnly Property Count As Integer
End Class
