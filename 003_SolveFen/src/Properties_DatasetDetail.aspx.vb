Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Partial Public Class Properties_DatasetDetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds four links into divVariableList, each calling the client-side InsertDatasetVar with a
    ''' bracketed token such as "[Next Record]". The string s starts as Nothing, and &amp; treats
    ''' that as empty.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim s As String

        s = s & "<a class=""HiddenLink"" href=""#"" onclick=""InsertDatasetVar('[Previous Record]')"">Previous Record</a><br/>"
        s = s & "<a class=""HiddenLink"" href=""#"" onclick=""InsertDatasetVar('[Next Record]')"">Next Record</a><br/>"
        s = s & "<a class=""HiddenLink"" href=""#"" onclick=""InsertDatasetVar('[File Attachments]')"">File Attachments</a><br/>"
        s = s & "<a class=""HiddenLink"" href=""#"" onclick=""InsertDatasetVar('[recordurl]')"">RecordURL</a><br/>"

        divVariableList.InnerHtml = s
    End Sub

End Class
