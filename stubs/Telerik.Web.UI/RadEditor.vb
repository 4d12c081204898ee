' Stand-in for Telerik.Web.UI's RadEditor: an editable frame (and an HTML source view) whose HTML posts back, with a toolbar of the declared tools and a paste event.
Namespace FileExplorer
    Public Class FileExplorerConfiguration
        Public Property UploadPaths As String() = {}
        Public Property ViewPaths As String() = {}
        Public Property DeletePaths As String() = {}
        Public Property SearchPatterns As String() = {"*.*"}
        Public Property EnableImageEditor As Boolean
        Public Property EnableThumbnailLinking As Boolean
    End Class
End Namespace

<Flags>
Public Enum EditModes
    Design = 1
    Html = 2
    Preview = 4
    All = 7
End Enum

Public Class EditorTool
    Public Property Name As String = ""
    Public Property Text As String = ""
    Public Property Enabled As Boolean = True
End Class

' A group of the toolbar's tools, as declared in the editor's <Tools>; a click on a tool runs Telerik.Web.UI.Editor.CommandList[Name].
<ParseChildren(True, "Tools")>
Public Class EditorToolGroup
    <PersistenceMode(PersistenceMode.InnerDefaultProperty)>
    Public ReadOnly Property Tools As New List(Of EditorTool)
End Class

Public Class EditorCssClass
    Public Property Name As String = ""
    Public Property Value As String = ""
End Class

Public Class EditorCssClassCollection
    Inherits List(Of EditorCssClass)
    Public Overloads Sub Add(name As String, value As String)
        Add(New EditorCssClass With {.Name = name, .Value = value})
    End Sub
End Class

Public Class RadEditor
    Inherits RadWebControl
    Implements IPostBackDataHandler
    Private body As String = ""
    Private ReadOnly others As New Dictionary(Of String, EditorTool)(StringComparer.OrdinalIgnoreCase)
    Public Property EditModes As EditModes = EditModes.All
    Public Property EnableResize As Boolean = True
    Public Property AllowScripts As Boolean
    Public Property Skin As String = ""
    ''' <summary>
    ''' ToolsFile and Skin are stored but never read here, while the real editor builds its toolbar
    ''' from the named tools XML file and styles itself with the named skin.
    ''' </summary>
    Public Property ToolsFile As String = ""
    Public Property OnClientPasteHtml As String = ""
    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Tools As New List(Of EditorToolGroup)
    Public ReadOnly Property CssClasses As New EditorCssClassCollection
    ''' <summary>
    ''' These dialog settings have no effect here, as no file browser is offered, unlike the real
    ''' editor's Image, Flash, Media and Document managers, which browse and upload within these
    ''' paths.
    ''' </summary>
    Public ReadOnly Property ImageManager As New FileExplorer.FileExplorerConfiguration
    Public ReadOnly Property FlashManager As New FileExplorer.FileExplorerConfiguration
    Public ReadOnly Property MediaManager As New FileExplorer.FileExplorerConfiguration
    Public ReadOnly Property DocumentManager As New FileExplorer.FileExplorerConfiguration

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    ' The HTML; script elements are left out unless AllowScripts.
    Public Property Content As String
        Get
            Return If(AllowScripts, body, System.Text.RegularExpressions.Regex.Replace(body, "<script[\s\S]*?</script\s*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
        End Get
        Set(value As String)
            body = If(value, "")
        End Set
    End Property

    Public Property Html As String
        Get
            Return Content
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    Public Function FindTool(name As String) As EditorTool
        Dim declared = Tools.SelectMany(Function(g) g.Tools).FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        If declared IsNot Nothing Then Return declared
        If Not others.ContainsKey(name) Then others(name) = New EditorTool With {.Name = name}
        Return others(name)
    End Function

    ' The hidden field carries the HTML URL-encoded, so that request validation lets it through.
    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.Write("<input type=""hidden"" id=""" & ClientID & "_value"" name=""" & UniqueID & """ value=""" & HttpUtility.UrlEncode(Content) & """/>")
        writer.Write("<textarea id=""" & ClientID & "_html"" style=""display:none;width:100%;height:400px"">" & HttpUtility.HtmlEncode(Content) & "</textarea>")
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        MyBase.Render(writer)
        writer.Write(Client.Init("editor", ClientID, (EditModes And EditModes.Html) <> 0))
        writer.Write(Client.Init("editorTools", ClientID, Tools.SelectMany(Function(g) g.Tools).Where(Function(t) t.Enabled).Select(Function(t) New With {t.Name, t.Text}).ToArray(), OnClientPasteHtml))
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Content = HttpUtility.UrlDecode(postCollection(postDataKey) & "")
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub
End Class
