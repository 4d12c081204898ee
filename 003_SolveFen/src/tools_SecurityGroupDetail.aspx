<%@ Page Inherits="SolveFen.tools_SecurityGroupDetail" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Security Group</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">Security Group</span></td>
            <td style="text-align:right;"><asp:Button ID="btnok" runat="server" Text="OK" /> <asp:Button ID="btnCancel" runat="server" Text="Cancel" /></td>
        </tr>
        <tr id="trmessage" runat="server" style="display:NONE;"><td colspan="2"></td></tr>
        <tr><td colspan="2">
            <table id="tbldetail" runat="server" cellpadding="3">
                <tr><td><asp:Label ID="lblSecurityGroup" runat="server" Text="Security Group:" /></td><td><asp:TextBox ID="txtGroupName" runat="server" Enabled="false" Width="200" /></td></tr>
                <tr><td><asp:Label ID="Label1" runat="server" Text="Default Skin:" /></td><td><asp:DropDownList ID="lstdefaultskin" runat="server" /></td></tr>
                <tr><td valign="top">Rights:</td><td>
                    <asp:CheckBox ID="chktools" runat="server" Text="Tools" /><br />
                    <asp:CheckBox ID="chkpublish" runat="server" Text="Publish" /><br />
                    <asp:CheckBox ID="chkeditpages" runat="server" Text="Edit Pages" /><br />
                    <asp:CheckBox ID="chkpublishpages" runat="server" Text="Publish Pages" /><br />
                    <asp:CheckBox ID="chkaddpages" runat="server" Text="Add Pages" /><br />
                    <asp:CheckBox ID="chkdeletepages" runat="server" Text="Delete Pages" /><br />
                    <asp:CheckBox ID="chkeditpageproperties" runat="server" Text="Edit Page Properties" /><br />
                    <asp:CheckBox ID="chkApproveComments" runat="server" Text="Approve Comments" /><br />
                    <asp:CheckBox ID="chkEditValueLists" runat="server" Text="Edit Value Lists" /><br />
                    <asp:CheckBox ID="chkManageUsers" runat="server" Text="Manage Users" /><br />
                    <asp:CheckBox ID="chkManageSecurityGroups" runat="server" Text="Manage Security Groups" /><br />
                    <asp:CheckBox ID="chkManageVariables" runat="server" Text="Manage Variables" /><br />
                    <asp:CheckBox ID="chkManagePageTemplates" runat="server" Text="Manage Page Templates" /><br />
                    <asp:CheckBox ID="chkManageTranslations" runat="server" Text="Manage Translations" /><br />
                    <asp:CheckBox ID="chkManageProperties" runat="server" Text="Manage Properties" /><br />
                    <asp:CheckBox ID="chkManageSkins" runat="server" Text="Manage Skins" /><br />
                    <asp:CheckBox ID="chkManageStyles" runat="server" Text="Manage Styles" />
                </td></tr>
                <tr id="trDatasetPermissions" runat="server" style="display:NONE;"><td valign="top"><span id="spandataset" runat="server">Datasets:</span></td><td>
                    <table cellpadding="0" cellspacing="0"><tr><td></td><td>Add</td><td>Edit</td><td>Delete</td><td>Find</td></tr><tr>
                        <td colspan="2" valign="top"><asp:CheckBoxList ID="ChkDatasetAdd" runat="server" TextAlign="Left" /></td>
                        <td valign="top"><asp:CheckBoxList ID="ChkDatasetEdit" runat="server" /></td>
                        <td valign="top"><asp:CheckBoxList ID="ChkDatasetDelete" runat="server" /></td>
                        <td valign="top"><asp:CheckBoxList ID="ChkDatasetFind" runat="server" /></td>
                    </tr></table>
                </td></tr>
                <tr id="trFileFolderPermissions" runat="server" style="display:NONE;"><td valign="top"><span id="spanfilefolder" runat="server">File Folders:</span></td><td>
                    <table cellpadding="0" cellspacing="0"><tr><td></td><td>Add</td><td>Delete</td></tr><tr>
                        <td colspan="2" valign="top"><asp:CheckBoxList ID="ChkFileFolderAdd" runat="server" TextAlign="Left" /></td>
                        <td valign="top"><asp:CheckBoxList ID="ChkFileFolderDelete" runat="server" /></td>
                    </tr></table>
                </td></tr>
            </table>
        </td></tr>
    </table>
    </form>
</body>
</html>
