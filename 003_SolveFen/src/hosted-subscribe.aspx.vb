''' <summary>
''' Adds an item name containing the accountname query value to the existing URLs of four
''' subscription links, and sets the activation span's label. It does this on every load, postbacks
''' included.
''' </summary>
Public Class hosted_subscribe
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strEmail As String
        strEmail = Request.QueryString("accountname")
        spanActivate.InnerHtml = "Start Subscription"
        lnkLite.HRef = lnkLite.HRef & "&item_name=SolveFen.com Lite (" & strEmail & ")"
        lnkStandard.HRef = lnkStandard.HRef & "&item_name=SolveFen.com Standard (" & strEmail & ")"
        lnkProfessional.HRef = lnkProfessional.HRef & "&item_name=SolveFen.com Pro (" & strEmail & ")"
        lnkEnterprise.HRef = lnkEnterprise.HRef & "&item_name=SolveFen.com Enterprise (" & strEmail & ")"
    End Sub

End Class
