Imports System.IO
Imports System.Xml.Serialization
Imports Sage.ReportObjects

Namespace Global.Evdavia.NET.ReportTreeInterfaces

    Public Interface IEntityObject
    End Interface

    Public Class TreeEntityCollection
        Inherits List(Of ReportTreeEntity)
    End Class

    ''' <summary>
    ''' A unit of a reporting tree: an account mask (BusinessRule) and a company code, with its
    ''' child units. The root of a saved tree is written by Save and read back by New(fileName).
    ''' </summary>
    <XmlRoot("reporttree")> _
    Public Class ReportTreeEntity
        Implements IEntityObject

        Public Property Name As String
        Public Property ID As String
        Public Property ParentID As String
        Public Property BusinessRule As String
        Public Property CompanyCode As String
        Public Property SimpleFilterValue As String
        Public Property Children As TreeEntityCollection

        <XmlIgnore()> _
        Public Property Parent As ReportTreeEntity

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Loads the tree saved in the file; this entity becomes its root.
        ''' </summary>
        Public Sub New(ByVal fileName As String)
            Dim objSaved As ReportTreeEntity
            Using objReader As New StreamReader(fileName)
                objSaved = New XmlSerializer(GetType(ReportTreeEntity)).Deserialize(objReader)
            End Using
            Name = objSaved.Name
            ID = objSaved.ID
            ParentID = objSaved.ParentID
            BusinessRule = objSaved.BusinessRule
            CompanyCode = objSaved.CompanyCode
            SimpleFilterValue = objSaved.SimpleFilterValue
            Children = objSaved.Children
        End Sub

        Public Sub Save(ByVal fileName As String)
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
            Using objWriter As New StreamWriter(fileName)
                Dim objSerializer As New XmlSerializer(GetType(ReportTreeEntity))
                objSerializer.Serialize(objWriter, Me)
            End Using
        End Sub

        Public Sub AddChild(ByVal child As ReportTreeEntity)
            If Children Is Nothing Then Children = New TreeEntityCollection
            child.Parent = Me
            child.ParentID = ID
            Children.Add(child)
        End Sub

        ''' <summary>
        ''' Matches account numbers against the current BusinessRule: a prefix with ? wildcards,
        ''' ignoring case. An empty rule matches every account.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property MatchRule As LinkBase
            Get
                Return New FullOrPartLink With {.PartOrFullLinkText = If(BusinessRule, "")}
            End Get
        End Property

    End Class

End Namespace
