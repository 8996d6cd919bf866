' Stand-in for Microsoft.Web.UI.WebControls (the IE Web Controls' TreeView, TreeNode, TreeViewSelectEventArgs), which
' cannot be had. A small ASP.NET server control with only the members 003_PMS's pages use: it keeps its nodes in view
' state, renders them as nested HTML lists, and raises SelectedIndexChange when a node's link posts back.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<Serializable()> Public Class TreeNode
    Public Property Text As String
    Public Property ImageUrl As String
    Public Property ExpandedImageUrl As String
    Public Property Expanded As Boolean
    Public Property Checked As Boolean
    Public Property ID As String
    Public Property NodeData As String
    Public ReadOnly Property Nodes As New TreeNodeCollection(Me)
    Friend Owner As TreeNodeCollection

    ''' <summary>
    ''' The node's position as dotted indexes from the top level, e.g. "0.2.1".
    ''' </summary>
    Public Function GetNodeIndex() As String
        Dim Index As String = CStr(Owner.IndexOf(Me))
        If Owner.ParentNode Is Nothing Then Return Index
        Return Owner.ParentNode.GetNodeIndex() & "." & Index
    End Function
End Class

<Serializable()> Public Class TreeNodeCollection
    Inherits System.Collections.ObjectModel.Collection(Of TreeNode)
    Friend ReadOnly ParentNode As TreeNode

    Friend Sub New(ByVal ParentNode As TreeNode)
        Me.ParentNode = ParentNode
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TreeNode)
        item.Owner = Me
        MyBase.InsertItem(index, item)
    End Sub
End Class

Public Class TreeViewSelectEventArgs
    Inherits EventArgs
    Public ReadOnly OldNode As String
    Public ReadOnly NewNode As String

    Public Sub New(ByVal OldNode As String, ByVal NewNode As String)
        Me.OldNode = OldNode
        Me.NewNode = NewNode
    End Sub
End Class

Public Delegate Sub SelectEventHandler(ByVal sender As Object, ByVal e As TreeViewSelectEventArgs)

Public Class TreeView
    Inherits WebControl
    Implements IPostBackEventHandler

    Private TopNodes As New TreeNodeCollection(Nothing)

    Public Event SelectedIndexChange As SelectEventHandler

    Public ReadOnly Property Nodes() As TreeNodeCollection
        Get
            Return TopNodes
        End Get
    End Property

    Public Property SelectedNodeIndex() As String
        Get
            Return CStr(ViewState("SelectedNodeIndex"))
        End Get
        Set(ByVal Value As String)
            ViewState("SelectedNodeIndex") = Value
        End Set
    End Property

    Protected Overrides Function SaveViewState() As Object
        Return New Pair(MyBase.SaveViewState(), TopNodes)
    End Function

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        Dim State As Pair = CType(savedState, Pair)
        MyBase.LoadViewState(State.First)
        TopNodes = CType(State.Second, TreeNodeCollection)
    End Sub

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim OldNode As String = SelectedNodeIndex
        SelectedNodeIndex = eventArgument
        RaiseEvent SelectedIndexChange(Me, New TreeViewSelectEventArgs(OldNode, eventArgument))
    End Sub

    Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    ''' <summary>
    ''' Every node is written as a nested ul/li list together with all of its children, whatever its
    ''' Expanded value, and Expanded only chooses ExpandedImageUrl over ImageUrl. In the library's
    ''' TreeView, a collapsed node's children are not shown until the node is expanded.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        RenderNodes(writer, TopNodes)
    End Sub

    Private Sub RenderNodes(ByVal writer As HtmlTextWriter, ByVal List As TreeNodeCollection)
        If List.Count = 0 Then Return
        writer.RenderBeginTag(HtmlTextWriterTag.Ul)
        For Each Node As TreeNode In List
            Dim Index As String = Node.GetNodeIndex()
            If Node.ID <> "" Then writer.AddAttribute("nodeid", Node.ID)
            If Node.NodeData <> "" Then writer.AddAttribute("nodedata", Node.NodeData)
            If Node.Checked Then writer.AddAttribute("checked", "checked")
            If Index = SelectedNodeIndex Then writer.AddAttribute(HtmlTextWriterAttribute.Class, "selected")
            writer.RenderBeginTag(HtmlTextWriterTag.Li)
            Dim Image As String = If(Node.Expanded AndAlso Node.ExpandedImageUrl <> "", Node.ExpandedImageUrl, Node.ImageUrl)
            If Image <> "" Then
                writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(Image))
                writer.RenderBeginTag(HtmlTextWriterTag.Img)
                writer.RenderEndTag()
            End If
            If Page IsNot Nothing Then writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(Me, Index))
            writer.RenderBeginTag(HtmlTextWriterTag.A)
            writer.WriteEncodedText(Node.Text)
            writer.RenderEndTag()
            RenderNodes(writer, Node.Nodes)
            writer.RenderEndTag()
        Next
        writer.RenderEndTag()
    End Sub
End Class
