Imports System.Data.SqlServerCe
Imports System.Web.UI

Public Class linkpage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call LoadLinkContents()
    End Sub

    ''' <summary>
    ''' Resolves the project folder from the query string and rejects any name that lands outside
    ''' the projects directory. It then opens the project's database, loads the contents XML with
    ''' embedded projects merged in into the tree, and gives each node an icon.
    ''' </summary>
    Public Sub LoadLinkContents()

        Dim strcontentsXML As String
        Dim projconn As SqlCeConnection
        ' This one-slot array is passed to getEmbeddedProjects along with the session.
        Dim aOpenedProjects(0) As String

        Dim strprojectname As String = Request.QueryString("projectname")
        Dim strprojectpath As String
        Dim strprojectsdir As String = GetProjectsPath(Request)
        strprojectpath = strprojectsdir + strprojectname + "\"

        ' A name such as "..\other" resolves outside the projects directory. The check fails with
        ' HTTP 400 before any connection string is built.
        If Not IsInsideFolder(strprojectsdir, strprojectpath) Then
            Throw New System.Web.HttpException(400, "Invalid project name.")
        End If

        'open the database 
        projconn = New SqlCeConnection("Data Source = " & strprojectpath & "data\project.sdf")
        projconn.Open()
        ' The Try starts only after Open succeeds, so the Finally closes a connection that is
        ' really open, even if loading the XML or the tree throws.
        Try

        ' store reference to project css
        Me.Header.Controls.AddAt(0, New LiteralControl("<link href=""../" & System.Web.HttpUtility.HtmlAttributeEncode(strprojectname) & "/pagestyles.css"" type=""text/css"" rel=""stylesheet""/>"))

        ' load content xml
        strcontentsXML = _Contents_Functions.GetContentsXML(projconn)
        strcontentsXML = _Contents_Functions.getEmbeddedProjects(strprojectpath, strprojectname, strcontentsXML, aOpenedProjects, Session, False)
        ' load contents into treeview
        TreeView_linkpage.Skin = "Metro"
        TreeView_linkpage.LoadXml(strcontentsXML)

        'set the images
        Dim tNode As Telerik.Web.UI.RadTreeNode
        ' Nodes with children get an open and a closed folder icon. Leaves get a page icon, and
        ' their expanded image is cleared so no folder icon carries over.
        For Each tNode In TreeView_linkpage.GetAllNodes
            If tNode.Nodes.Count > 0 Then
                'we have children
                tNode.ExpandedImageUrl = "images/tree_openfolder.gif"
                tNode.ImageUrl = "images/tree_closedfolder.gif"
            Else
                tNode.ExpandedImageUrl = ""
                tNode.ImageUrl = "images/tree_page.gif"
            End If
        Next

        ' Loading the XML can leave a node selected, so the tree is shown with nothing selected.
        TreeView_linkpage.UnselectAllNodes()

        Finally
        'close the database
        projconn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before comparing, and null
    ''' or empty input becomes the current directory. A separator is appended to the base so that
    ''' "C:\p" cannot match "C:\p2\".
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal strbase As String, ByVal strpath As String) As Boolean
        Dim strfullbase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(strbase), ".", strbase))
        Dim strfullpath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(strpath), ".", strpath))
        If Not strfullbase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strfullbase = strfullbase & System.IO.Path.DirectorySeparatorChar.ToString()
        End If
        ' The comparison ignores case. The length test rejects a path that resolves to the base
        ' itself. For example, with base "C:\p\", project "a" gives "C:\p\a\", which is True,
        ' while "..\x" gives "C:\x\", which is False.
        Return strfullpath.StartsWith(strfullbase, StringComparison.OrdinalIgnoreCase) AndAlso strfullpath.Length > strfullbase.Length
    End Function

End Class
