Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls

Imports Microsoft.VisualBasic
Imports System.Data.SqlServerCe
Imports System.IO

''' <summary>
''' Saves a file from the Telerik AsyncUpload control into a data subfolder, then tells the parent
''' page to refresh. The handler reads path, folder and recordid from the query string, resolves
''' &lt;path&gt;data\&lt;folder&gt;\ to a full path, and stops unless that path lies under the
''' projects root from _Misc.GetProjectsPath. It creates the folder when needed and saves the upload
''' under its bare file name. With no recordid the parent reloads its own URL; otherwise the
''' parent's Form1 is set to edit that record and submitted.
''' </summary>
Public Class uploadfile
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

    Protected Sub AsyncUpload1_FileUploaded(sender As Object, e As Telerik.Web.UI.FileUploadedEventArgs) Handles AsyncUpload1.FileUploaded
        Dim sPath As String
        Dim sFile As String
        Dim sScript As String

        Dim sFolder As String = Request.QueryString("path")
        Dim sTable As String = Request.QueryString("folder")
        Dim sRecordID As String = Request.QueryString("recordid")


        ' If either parameter is missing the handler ends with no file saved and no script sent.
        If sFolder = "" Or sTable = "" Then
            Exit Sub
        End If
        Dim sBase As String = Path.GetFullPath(_Misc.GetProjectsPath(Request))
        ' The trailing separator makes the prefix check match whole folder names, so "<root>x" is
        ' not accepted as inside "<root>".
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase = sBase & Path.DirectorySeparatorChar
        End If
        ' GetFullPath resolves ".." segments before the prefix check compares the folder with the
        ' root.
        Dim sDataFolder As String = Path.GetFullPath(sFolder & "data\" & sTable & "\")
        If Not sDataFolder.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If

        If Directory.Exists(sDataFolder) = False Then
            Directory.CreateDirectory(sDataFolder)
        End If


        ' GetFileName drops any directory part of the name sent by the client.
        sFile = Path.GetFileName(e.File.FileName)
        sPath = Path.Combine(sDataFolder, sFile)

        Try

            e.File.SaveAs(sPath)

            sScript = "<SCRIPT type='text/javascript'>"
            If sRecordID = "" Then
                sScript = sScript & "var surl=parent.location.href;"
                sScript = sScript & "parent.location.href=surl;"
            Else
                sScript = sScript & "parent.document.getElementById(""Form1"").txtdatasetaction.value=""edit"";"
                sScript = sScript & "parent.document.getElementById(""Form1"").txtdatasetid.value=""" & HttpUtility.JavaScriptStringEncode(sRecordID) & """;"
                sScript = sScript & "parent.document.getElementById(""Form1"").submit();"
            End If
            sScript = sScript & "</Script>"
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)

        Catch ex As Exception

            ' On failure the message is written to the response and no refresh script is
            ' registered.
            Response.Write("Error: " & ex.Message)

        End Try


    End Sub


    Protected Sub btnUploadTrigger_Click(sender As Object, e As EventArgs) Handles btnUploadTrigger.Click

    End Sub
End Class
