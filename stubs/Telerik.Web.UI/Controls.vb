' Stand-in for Telerik.Web.UI's script and Ajax managers, RadButton, RadTabStrip and RadAsyncUpload: plain HTML and ordinary postbacks.
<Assembly: WebResource("Telerik.Web.UI.Telerik.js", "text/javascript")>

Friend Module Client
    ' Registers the one client script (and __doPostBack) with the page.
    Friend Sub Register(c As Control)
        c.Page.ClientScript.RegisterClientScriptResource(GetType(RadScriptManager), "Telerik.Web.UI.Telerik.js")
        c.Page.ClientScript.GetPostBackEventReference(c, "")
    End Sub

    ' A script element that calls Telerik.<name>(args as JSON).
    Friend Function Init(name As String, ParamArray args() As Object) As String
        Dim json As New Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
        Return "<script type=""text/javascript"">Telerik." & name & "(" & String.Join(",", args.Select(Function(a) json.Serialize(a))) & ");</script>"
    End Function
End Module

' A control that brings the client script to its page.
Public MustInherit Class RadWebControl
    Inherits WebControl
    Protected Sub New(Optional tag As HtmlTextWriterTag = HtmlTextWriterTag.Div)
        MyBase.New(tag)
    End Sub
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Client.Register(Me)
    End Sub
End Class

''' <summary>
''' A plain Control here, while the real RadScriptManager derives from ASP.NET's ScriptManager, so
''' ScriptManager features such as partial rendering for UpdatePanel are not there.
''' </summary>
Public Class RadScriptManager
    Inherits Control
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Client.Register(Me)
    End Sub
End Class

''' <summary>
''' Does nothing here: the real RadAjaxManager turns postbacks of the controls named in its
''' AjaxSettings into Ajax requests that update only the named controls, but here they stay full
''' postbacks.
''' </summary>
Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadAjaxPanel
    Inherits Panel
    ' A postback from inside the panel is posted in the background by the client script, which takes from the
    ' response only the panel, the page's state fields and the startup scripts; so what the page's code added to
    ' the head stays in the browser. The server renders the whole page, so the panel keeps those additions (as HTML)
    ' in its view state and puts them back for the postbacks that follow.
    Private headCount As Integer = -1

    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        If Page.Header IsNot Nothing Then headCount = Page.Header.Controls.Count
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Page.IsPostBack AndAlso headCount >= 0 AndAlso Page.Header.Controls.Count = headCount AndAlso ViewState("head") IsNot Nothing Then
            Page.Header.Controls.Add(New LiteralControl(ViewState("head")))
        End If
    End Sub

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        MyBase.AddAttributesToRender(writer)
        writer.AddAttribute("data-ajaxpanel", "true")
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Client.Register(Me)
        If headCount < 0 Then Return
        Dim html = ""
        For i = headCount To Page.Header.Controls.Count - 1
            If TypeOf Page.Header.Controls(i) Is LiteralControl Then html &= CType(Page.Header.Controls(i), LiteralControl).Text
        Next
        ViewState("head") = html
    End Sub
End Class

Public Class RadButton
    Inherits WebControl
    Implements IPostBackEventHandler
    Public Property Text As String = ""
    Public Property AutoPostBack As Boolean = True
    Public Property OnClientClicked As String = ""
    Public Event Click As EventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Input)
    End Sub

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Type, If(AutoPostBack, "submit", "button"))
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        writer.AddAttribute(HtmlTextWriterAttribute.Value, Text)
        ' The page's onclick (set in code) runs first, then the OnClientClicked handler.
        Dim onclick = Attributes("onclick")
        ' Here the handler gets the input element and an empty object, where the real RadButton
        ' passes its client-side button object and an event-arguments object.
        If OnClientClicked <> "" Then Attributes("onclick") = onclick & ";" & OnClientClicked & "(this,{});"
        MyBase.AddAttributesToRender(writer)
        If onclick Is Nothing Then Attributes.Remove("onclick") Else Attributes("onclick") = onclick
    End Sub

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub
End Class

Public Class RadTab
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property Enabled As Boolean = True
    Public Property Selected As Boolean
End Class

Public Class RadTabStripEventArgs
    Inherits EventArgs
    Public Property Tab As RadTab
End Class

Public Delegate Sub RadTabStripEventHandler(sender As Object, e As RadTabStripEventArgs)

<ParseChildren(True)>
Public Class RadTabStrip
    Inherits RadWebControl
    Implements IPostBackEventHandler
    Public ReadOnly Property Tabs As New Collection(Of RadTab)
    Public Event TabClick As RadTabStripEventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    Public Property SelectedIndex As Integer
        Get
            If ViewState("si") IsNot Nothing Then Return ViewState("si")
            Return Tabs.IndexOf(Tabs.FirstOrDefault(Function(t) t.Selected))
        End Get
        Set(value As Integer)
            ViewState("si") = value
        End Set
    End Property

    Public ReadOnly Property SelectedTab As RadTab
        Get
            Return If(SelectedIndex >= 0 AndAlso SelectedIndex < Tabs.Count, Tabs(SelectedIndex), Nothing)
        End Get
    End Property

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.Write("<ul class=""rtsUL"">")
        For i = 0 To Tabs.Count - 1
            Dim t = Tabs(i), cls = If(i = SelectedIndex, " rtsSelected", If(t.Enabled, "", " rtsDisabled"))
            Dim href = If(t.Enabled, " href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, i.ToString())) & """", "")
            writer.Write("<li class=""rtsLI" & cls & """><a class=""rtsLink""" & href & ">" & HttpUtility.HtmlEncode(t.Text) & "</a></li>")
        Next
        writer.Write("</ul>")
    End Sub

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        SelectedIndex = CInt(eventArgument)
        RaiseEvent TabClick(Me, New RadTabStripEventArgs With {.Tab = SelectedTab})
    End Sub
End Class

Public Class UploadedFile
    Private ReadOnly posted As HttpPostedFile
    Friend Sub New(f As HttpPostedFile)
        posted = f
    End Sub
    Public ReadOnly Property FileName As String
        Get
            Return Path.GetFileName(posted.FileName.Replace("\", "/"))
        End Get
    End Property
    Public Function GetName() As String
        Return FileName
    End Function
    Public ReadOnly Property InputStream As Stream
        Get
            Return posted.InputStream
        End Get
    End Property
    Public ReadOnly Property ContentLength As Integer
        Get
            Return posted.ContentLength
        End Get
    End Property
    Public Sub SaveAs(fileName As String)
        posted.InputStream.Position = 0
        Using f = File.Create(fileName)
            posted.InputStream.CopyTo(f)
        End Using
    End Sub
End Class

Public Class FileUploadedEventArgs
    Inherits EventArgs
    Public Property File As UploadedFile
End Class

Public Delegate Sub FileUploadedEventHandler(sender As Object, e As FileUploadedEventArgs)

' A file input; the chosen file comes with the next postback and raises FileUploaded.
Public Class RadAsyncUpload
    Inherits RadWebControl
    Implements IPostBackDataHandler
    Public Property OnClientFileUploaded As String = ""
    Public ReadOnly Property UploadedFiles As New List(Of UploadedFile)
    Public Event FileUploaded As FileUploadedEventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Input)
    End Sub

    ''' <summary>
    ''' Here the file travels in the ordinary multipart form post, while the real RadAsyncUpload
    ''' sends a chosen file in the background at once and keeps it in a temporary folder until the
    ''' postback.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        If Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        Page.RegisterRequiresPostBack(Me)
    End Sub

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Type, "file")
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        If OnClientFileUploaded <> "" Then writer.AddAttribute("onchange", "Telerik.uploaded(this,'" & OnClientFileUploaded & "')")
        MyBase.AddAttributesToRender(writer)
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Dim f = Page.Request.Files(UniqueID)
        If f Is Nothing OrElse f.FileName = "" Then Return False
        UploadedFiles.Add(New UploadedFile(f))
        Return True
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        For Each f In UploadedFiles
            RaiseEvent FileUploaded(Me, New FileUploadedEventArgs With {.File = f})
        Next
    End Sub
End Class
