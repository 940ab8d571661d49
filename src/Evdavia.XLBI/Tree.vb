''' <summary>
''' A tree of values: its roots are in Nodes. Nodes are added by the caller; a new node does not
''' add itself to its parent or to the tree.
''' </summary>
Public Class Tree(Of T)

    Private ReadOnly mlstNodes As New List(Of TreeNode(Of T))

    Public ReadOnly Property Nodes() As List(Of TreeNode(Of T))
        Get
            Return mlstNodes
        End Get
    End Property

    ''' <summary>
    ''' Every node at every depth, each parent before its children.
    ''' </summary>
    Public Function NodesToList() As List(Of TreeNode(Of T))
        Dim lstAll As New List(Of TreeNode(Of T))
        For Each objNode As TreeNode(Of T) In mlstNodes
            objNode.AddToList(lstAll)
        Next
        Return lstAll
    End Function

End Class

''' <summary>
''' One node of a Tree: its value, its parent (Nothing for a root) and its child nodes.
''' </summary>
Public Class TreeNode(Of T)

    Private ReadOnly mobjValue As T
    Private ReadOnly mobjParent As TreeNode(Of T)
    Private ReadOnly mlstNodes As New List(Of TreeNode(Of T))

    Public Property ID As String

    Public Sub New(ByVal value As T, ByVal parent As TreeNode(Of T), ByVal tree As Tree(Of T))
        mobjValue = value
        mobjParent = parent
    End Sub

    Public ReadOnly Property Value() As T
        Get
            Return mobjValue
        End Get
    End Property

    Public ReadOnly Property Parent() As TreeNode(Of T)
        Get
            Return mobjParent
        End Get
    End Property

    Public ReadOnly Property Nodes() As List(Of TreeNode(Of T))
        Get
            Return mlstNodes
        End Get
    End Property

    ''' <summary>
    ''' The depth of the node: 1 for a root.
    ''' </summary>
    Public ReadOnly Property NodeLevel() As Integer
        Get
            If mobjParent Is Nothing Then Return 1
            Return mobjParent.NodeLevel + 1
        End Get
    End Property

    Friend Sub AddToList(ByVal lstAll As List(Of TreeNode(Of T)))
        lstAll.Add(Me)
        For Each objNode As TreeNode(Of T) In mlstNodes
            objNode.AddToList(lstAll)
        Next
    End Sub

End Class
