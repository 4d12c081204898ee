' Stand-in for Telerik.Web.UI's RadTreeView: nodes load from and save to the contents XML; the client script draws and edits them and posts them back as XML.
Public Interface IRadTreeNodeContainer
    ReadOnly Property Nodes As RadTreeNodeCollection
End Interface

Public Class RadTreeNodeCollection
    Inherits Collection(Of RadTreeNode)
    Private ReadOnly container As IRadTreeNodeContainer

    Friend Sub New(owner As IRadTreeNodeContainer)
        container = owner
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As RadTreeNode)
        item.Remove()
        item.parent = container
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Me(index).parent = Nothing
        MyBase.RemoveItem(index)
    End Sub
End Class

Public Class RadTreeNode
    Implements IRadTreeNodeContainer
    Friend parent As IRadTreeNodeContainer
    Friend isSelected As Boolean
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property ImageUrl As String = ""
    Public Property ExpandedImageUrl As String = ""
    Public Property CssClass As String = ""
    Public Property Visible As Boolean = True
    Public Property Expanded As Boolean
    Public ReadOnly Property Attributes As New NameValueCollection
    Public ReadOnly Property Nodes As RadTreeNodeCollection Implements IRadTreeNodeContainer.Nodes

    Public Sub New()
        Nodes = New RadTreeNodeCollection(Me)
    End Sub

    Public ReadOnly Property Owner As IRadTreeNodeContainer
        Get
            Return parent
        End Get
    End Property

    Public ReadOnly Property ParentNode As RadTreeNode
        Get
            Return TryCast(parent, RadTreeNode)
        End Get
    End Property

    Public ReadOnly Property TreeView As RadTreeView
        Get
            Return If(TryCast(parent, RadTreeView), ParentNode?.TreeView)
        End Get
    End Property

    Public Property Selected As Boolean
        Get
            Return isSelected
        End Get
        Set(value As Boolean)
            If value AndAlso TreeView IsNot Nothing AndAlso Not TreeView.MultipleSelect Then TreeView.UnselectAllNodes()
            isSelected = value
        End Set
    End Property

    Public Sub ExpandParentNodes()
        Dim p = ParentNode
        Do While p IsNot Nothing
            p.Expanded = True
            p = p.ParentNode
        Loop
    End Sub

    Public Sub Remove()
        parent?.Nodes.Remove(Me)
    End Sub

    Public Function IsAncestorOf(node As RadTreeNode) As Boolean
        Dim p = node?.ParentNode
        Do While p IsNot Nothing
            If p Is Me Then Return True
            p = p.ParentNode
        Loop
        Return False
    End Function
End Class

Public Class RadMenuItem
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property ImageUrl As String = ""
End Class

<ParseChildren(True)>
Public Class RadTreeViewContextMenu
    Inherits Control
    Public ReadOnly Property Items As New List(Of RadMenuItem)
End Class

Public Enum RadTreeViewDropPosition
    Over
    Above
    Below
End Enum

Public Class RadTreeNodeDragDropEventArgs
    Inherits EventArgs
    Public Property SourceDragNode As RadTreeNode
    Public Property DestDragNode As RadTreeNode
    Public Property DropPosition As RadTreeViewDropPosition
    Public Property DraggedNodes As List(Of RadTreeNode)
End Class

Public Delegate Sub RadTreeViewDragDropEventHandler(sender As Object, e As RadTreeNodeDragDropEventArgs)

<ParseChildren(True)>
Public Class RadTreeView
    Inherits RadWebControl
    Implements IRadTreeNodeContainer, IPostBackDataHandler, IPostBackEventHandler
    ' Settings kept across postbacks, as the code sets them only on some requests.
    Private Shared ReadOnly Kept As String() = {"AllowNodeEditing", "EnableDragAndDrop", "EnableDragAndDropBetweenNodes", "MultipleSelect",
        "OnClientNodeClicking", "OnClientNodeDropping", "OnClientNodeEditing", "OnClientContextMenuItemClicking", "Skin", "ShowLineImages"}
    Public ReadOnly Property Nodes As RadTreeNodeCollection Implements IRadTreeNodeContainer.Nodes
    Public ReadOnly Property ContextMenus As New List(Of RadTreeViewContextMenu)
    Public Property AllowNodeEditing As Boolean
    Public Property EnableDragAndDrop As Boolean
    Public Property EnableDragAndDropBetweenNodes As Boolean
    Public Property MultipleSelect As Boolean
    ''' <summary>
    ''' Skin and ShowLineImages are kept across postbacks but never reach the rendering here, while
    ''' the real tree applies the named skin's styles and draws connecting lines between nodes when
    ''' ShowLineImages is true.
    ''' </summary>
    Public Property ShowLineImages As Boolean = True
    Public Property Skin As String = ""
    Public Property OnClientNodeClicking As String = ""
    Public Property OnClientNodeDropping As String = ""
    Public Property OnClientNodeEditing As String = ""
    Public Property OnClientContextMenuItemClicking As String = ""
    Public Event NodeDrop As RadTreeViewDragDropEventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
        Nodes = New RadTreeNodeCollection(Me)
    End Sub

    Public Function GetAllNodes() As List(Of RadTreeNode)
        Dim all As New List(Of RadTreeNode)
        Dim walk As Action(Of RadTreeNodeCollection) = Sub(nodes)
                                                            For Each n In nodes
                                                                all.Add(n)
                                                                walk(n.Nodes)
                                                            Next
                                                        End Sub
        walk(Nodes)
        Return all
    End Function

    Public ReadOnly Property SelectedNodes As List(Of RadTreeNode)
        Get
            Return GetAllNodes().Where(Function(n) n.Selected).ToList()
        End Get
    End Property

    Public ReadOnly Property SelectedNode As RadTreeNode
        Get
            Return SelectedNodes.FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property SelectedValue As String
        Get
            Return If(SelectedNode?.Value, "")
        End Get
    End Property

    Public Function FindNodeByValue(value As String) As RadTreeNode
        Return GetAllNodes().FirstOrDefault(Function(n) n.Value = value)
    End Function

    Public Sub CollapseAllNodes()
        GetAllNodes().ForEach(Sub(n) n.Expanded = False)
    End Sub

    Public Sub UnselectAllNodes()
        GetAllNodes().ForEach(Sub(n) n.isSelected = False)
    End Sub

    ' <Tree><Node Text=".." Value=".." ...>...</Node></Tree>; attributes other than the node's own properties go to Attributes.
    Public Sub LoadXml(xml As String)
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Nodes.Clear()
        AddNodes(Nodes, doc.DocumentElement)
    End Sub

    Private Shared Sub AddNodes(nodes As RadTreeNodeCollection, element As XmlElement)
        For Each e In element.ChildNodes.OfType(Of XmlElement)()
            Dim n As New RadTreeNode
            For Each a As XmlAttribute In e.Attributes
                Select Case a.Name.ToLowerInvariant()
                    Case "text" : n.Text = a.Value
                    Case "value" : n.Value = a.Value
                    Case "imageurl" : n.ImageUrl = a.Value
                    Case "expandedimageurl" : n.ExpandedImageUrl = a.Value
                    Case "cssclass" : n.CssClass = a.Value
                    Case "visible" : n.Visible = a.Value.ToLowerInvariant() <> "false"
                    Case "expanded" : n.Expanded = a.Value.ToLowerInvariant() = "true"
                    Case "selected" : n.isSelected = a.Value.ToLowerInvariant() = "true"
                    Case Else : n.Attributes(a.Name) = a.Value
                End Select
            Next
            nodes.Add(n)
            AddNodes(n.Nodes, e)
        Next
    End Sub

    Public Function GetXml() As String
        Return ToXml(False)
    End Function

    ' With state, the nodes' Expanded and Selected go too (for the page's hidden field).
    Private Function ToXml(withState As Boolean) As String
        Dim sb As New Text.StringBuilder
        Using w = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            w.WriteStartElement("Tree")
            WriteNodes(w, Nodes, withState)
            w.WriteEndElement()
        End Using
        Return sb.ToString()
    End Function

    Private Shared Sub WriteNodes(w As XmlWriter, nodes As RadTreeNodeCollection, withState As Boolean)
        For Each n In nodes
            w.WriteStartElement("Node")
            w.WriteAttributeString("Text", n.Text)
            w.WriteAttributeString("Value", n.Value)
            If n.ImageUrl <> "" Then w.WriteAttributeString("ImageUrl", n.ImageUrl)
            If n.ExpandedImageUrl <> "" Then w.WriteAttributeString("ExpandedImageUrl", n.ExpandedImageUrl)
            If n.CssClass <> "" Then w.WriteAttributeString("CssClass", n.CssClass)
            If Not n.Visible Then w.WriteAttributeString("Visible", "False")
            If withState AndAlso n.Expanded Then w.WriteAttributeString("Expanded", "True")
            If withState AndAlso n.Selected Then w.WriteAttributeString("Selected", "True")
            For Each key In n.Attributes.AllKeys
                w.WriteAttributeString(key, n.Attributes(key))
            Next
            WriteNodes(w, n.Nodes, withState)
            w.WriteEndElement()
        Next
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Object() {MyBase.SaveViewState(), Kept.Select(Function(p) CallByName(Me, p, CallType.Get)).ToArray(), ContextMenus.Select(Function(m) m.Visible).ToArray()}
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state = CType(savedState, Object())
        MyBase.LoadViewState(state(0))
        For i = 0 To Kept.Length - 1
            CallByName(Me, Kept(i), CallType.Let, CType(state(1), Object())(i))
        Next
        Dim menus = CType(state(2), Boolean())
        For i = 0 To Math.Min(menus.Length, ContextMenus.Count) - 1
            ContextMenus(i).Visible = menus(i)
        Next
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Dim posted = postCollection(postDataKey)
        If posted <> "" Then LoadXml(HttpUtility.UrlDecode(posted))
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

    ' "drop|<source index>|<destination index>|over|above|below", an index being like "0:2:1".
    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim parts = eventArgument.Split("|"c)
        If parts(0) <> "drop" Then Return
        Dim source = NodeAt(parts(1))
        RaiseEvent NodeDrop(Me, New RadTreeNodeDragDropEventArgs With {.SourceDragNode = source, .DestDragNode = NodeAt(parts(2)),
            .DropPosition = [Enum].Parse(GetType(RadTreeViewDropPosition), parts(3), True),
            .DraggedNodes = If(source.Selected, SelectedNodes, New List(Of RadTreeNode) From {source})})
    End Sub

    Private Function NodeAt(index As String) As RadTreeNode
        Dim container As IRadTreeNodeContainer = Me
        For Each i In index.Split(":"c)
            container = container.Nodes(CInt(i))
        Next
        Return container
    End Function

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.Write("<input type=""hidden"" id=""" & ClientID & "_xml"" name=""" & UniqueID & """ value=""" & HttpUtility.UrlEncode(ToXml(True)) & """/>")
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        MyBase.Render(writer)
        writer.Write(Client.Init("tree", ClientID, New With {.uid = UniqueID, .edit = AllowNodeEditing, .drag = EnableDragAndDrop, .between = EnableDragAndDropBetweenNodes,
            .multi = MultipleSelect, .clicking = OnClientNodeClicking, .dropping = OnClientNodeDropping, .editing = OnClientNodeEditing,
            .menuClicking = OnClientContextMenuItemClicking, .menu = ContextMenus.Where(Function(m) m.Visible).SelectMany(Function(m) m.Items).ToArray()}))
    End Sub
End Class
