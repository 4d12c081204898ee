' Stand-in for Telerik.Web.UI's RadWindow and RadWindowManager: in-page dialogs holding an iframe, opened by the client script.
<Flags>
Public Enum WindowBehaviors
    None = 0
    Resize = 1
    Minimize = 2
    Close = 4
    Pin = 8
    Maximize = 16
    Move = 32
    Reload = 64
    [Default] = 127
End Enum

Public Class RadWindow
    Inherits WebControl
    Public Property NavigateUrl As String = ""
    Public Property Modal As Boolean
    Public Property VisibleOnPageLoad As Boolean
    Public Property Behaviors As WindowBehaviors = WindowBehaviors.Default
    Public Property OnClientClose As String = ""
    Public Property Title As String = ""

    ' What the client script needs to open the window.
    Friend Function Settings(page As Page) As Object
        ' Only the Close flag of Behaviors is passed on; Telerik's RadWindow also applies Resize,
        ' Move, Maximize and the other flags.
        Return New With {.name = ID & "", .url = If(NavigateUrl = "", "", page.ResolveClientUrl(NavigateUrl)), .title = Title,
            .width = If(Width.IsEmpty, 400, Width.Value), .height = If(Height.IsEmpty, 300, Height.Value), .modal = Modal,
            .close = (Behaviors And WindowBehaviors.Close) <> 0, .onClose = OnClientClose, .show = VisibleOnPageLoad}
    End Function
End Class

<ParseChildren(True)>
Public Class RadWindowManager
    Inherits RadWebControl
    Public ReadOnly Property Windows As New List(Of RadWindow)

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write(Client.Init("windows", CObj(Windows.Select(Function(w) w.Settings(Page)).ToArray())))
    End Sub
End Class
