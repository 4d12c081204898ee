<%@ Page Inherits="SolveFen._default" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<%-- Elements hidden at start say display:NONE; in capitals, and every style ends with ";": Mono keeps the style parsed from
     this markup, so after a postback setting "none" again would not hide an element that an earlier response showed. --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Manage Projects</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <style type="text/css">
        body { font-family: Arial, sans-serif; font-size: 10pt; color: #333333; margin: 20px; }
        .Selected, .NotSelected { display: inline-block; padding: 6px 14px; text-decoration: none; font-size: 12pt; }
        .Selected { color: #ffffff; background: #49a4ea; }
        .NotSelected { color: #49a4ea; }
        .trProjectRow:hover { background: #eef6fd; cursor: pointer; }
        .CreateProjectRow { font-size: 12pt; color: #49a4ea; }
        .CreateProjectRowSummary { color: #777777; }
        .ManageCover { position: fixed; left: 0; top: 0; right: 0; bottom: 0; background: rgba(0,0,0,.4); z-index: 2000; }
        .MessageBox { width: 400px; margin: 120px auto; padding: 20px; background: #ffffff; border: 1px solid #888888; }
        .rgSelectedRow { background: #cde6fa; }
        .rgRow, .rgAltRow { cursor: pointer; }
    </style>
    <script type="text/javascript" src="engine.js"></script>
    <script type="text/javascript" src="default.js"></script>
</head>
<body id="body" runat="server">
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager" runat="server" />
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
    <div id="divtransparency" runat="server" class="ManageCover" style="display:NONE;">
        <div id="divLoadMsg" runat="server" class="MessageBox"></div>
    </div>
    <div id="divPasswordPromptHTML" runat="server" style="display:NONE;">
        Password: <asp:TextBox ID="txtManageProjectsPassword" runat="server" TextMode="Password" />
        <asp:Button ID="btnPasswordOK" runat="server" Text="OK" />
    </div>
    <div id="divMessage" runat="server"></div>
    <div id="divContent" runat="server">
        <div id="tdManageProjectsHeading" runat="server" style="font-size:20pt;">Manage Projects <span id="spanServicePack" runat="server" style="font-size:9pt;color:#999999;"></span></div>
        <div id="divtestserver" runat="server"></div>
        <div id="divWelcome" runat="server" style="display:NONE;">
            Welcome <span id="spanWelcomeUsername" runat="server"></span>
            <asp:LinkButton ID="lnkSignOut" runat="server" Text="Sign Out" />
            <span id="spanSubscribeMsg" runat="server"></span>
        </div>
        <div id="divSignIn" runat="server" style="display:NONE;">
            <asp:Panel runat="server" DefaultButton="SignIn" style="display:inline;">
            Account: <asp:TextBox ID="txtSigninAccountName" runat="server" />
            Password: <asp:TextBox ID="txtSigninPassword" runat="server" TextMode="Password" />
            <asp:Button ID="SignIn" runat="server" Text="Sign In" />
            </asp:Panel>
            <asp:LinkButton ID="lnkCreateHostedAccount" runat="server" Text="Create an account" />
            <div id="divLoginError" runat="server"></div>
        </div>
        <div id="divHosted_Msg" runat="server" style="display:NONE;">
            <div id="divSignupError" runat="server"></div>
            <asp:Panel runat="server" DefaultButton="btnCreateAccount" style="display:inline;">
            Name: <asp:TextBox ID="txtSignupName" runat="server" /><br />
            Company: <asp:TextBox ID="txtSignupCompany" runat="server" /><br />
            Email: <asp:TextBox ID="txtSignupEmail" runat="server" /><br />
            Password: <asp:TextBox ID="txtSignupPassword" runat="server" TextMode="Password" /><br />
            Confirm Password: <asp:TextBox ID="txtSignupConfirmPassword" runat="server" TextMode="Password" /><br />
            <asp:Button ID="btnCreateAccount" runat="server" Text="Create Account" />
            </asp:Panel>
            <asp:LinkButton ID="lnkSignIn" runat="server" Text="Sign In" />
        </div>
        <div id="divChangeHostedPassword" runat="server" style="display:NONE;">
            <asp:Panel runat="server" DefaultButton="btnChangeAccountPassword">
            Old Password: <asp:TextBox ID="txtoldpassword" runat="server" TextMode="Password" />
            New Password: <asp:TextBox ID="txtnewpassword" runat="server" TextMode="Password" />
            Confirm: <asp:TextBox ID="txtnewpassword_confirm" runat="server" TextMode="Password" />
            <asp:Button ID="btnChangeAccountPassword" runat="server" Text="Change Password" />
            </asp:Panel>
        </div>
        <p>
            <asp:LinkButton ID="lnkRecent" runat="server" Text="Recent" CssClass="Selected" />
            <asp:LinkButton ID="lnkOpen" runat="server" Text="Open" CssClass="NotSelected" />
            <asp:LinkButton ID="lnkNew" runat="server" Text="New" CssClass="NotSelected" />
            &nbsp; <asp:LinkButton ID="lnkShowMoreDetail" runat="server" Text="Show More Detail" />
            &nbsp; <a id="lnkPasswordProtect" runat="server" style="cursor:pointer;color:#49a4ea;"></a>
            &nbsp; <asp:LinkButton ID="lnkRemoveExpiredProjects" runat="server" Text="Remove Expired Projects" style="display:NONE;" />
        </p>
        <div id="divShowHostedAccounts" runat="server" style="display:NONE;"><a href="HostedAccounts.aspx" target="_blank">Hosted Accounts</a></div>
        <div id="divPasswordForm" style="display:none">
            Password: <asp:TextBox ID="txtAssignPassword" runat="server" TextMode="Password" />
            Confirm: <asp:TextBox ID="txtAssignPassword_confirm" runat="server" TextMode="Password" />
            <asp:Button ID="btnAssignPassword" runat="server" Text="Assign Password" />
            <asp:Button ID="btnRemovePassword" runat="server" Text="Remove Password" style="display:NONE;" />
        </div>
        <div id="divTabHeading" runat="server" style="font-size:16pt;color:#555555;"></div>
        <asp:Panel ID="divAddForm" runat="server" DefaultButton="btnCreateProject" style="display:none">
            <span id="spanAddTitle" style="font-size:14pt"></span><br />
            Project Name: <asp:TextBox ID="txtCreateProjectName" runat="server" />
            <asp:Button ID="btnCreateProject" runat="server" Text="Create" />
            <input id="txtTemplate" runat="server" type="hidden" />
        </asp:Panel>
        <div id="divCreateList" runat="server" style="display:NONE;"></div>
        <div id="divProjectList" runat="server">
            <div id="divButtonContainer" runat="server" style="float:right;width:220px;padding-left:20px;">
                <table id="tblbuttons" runat="server" align="right" cellpadding="3">
                    <tr><td><telerik:RadButton ID="btnOpen" runat="server" Text="Open" AutoPostBack="false" OnClientClicked="OpenProject" /></td></tr>
                    <tr><td><input id="btnProjectInfo" runat="server" type="button" value="Project Info" onclick="ShowProjectInfo()" style="display:NONE;" /></td></tr>
                    <tr><td><asp:Button ID="btnBackup" runat="server" Text="Backup" OnClientClick="return SelectedProject() != '';" /></td></tr>
                    <tr><td id="tdUploadButton" runat="server">
                        <input id="btnUpload" runat="server" type="submit" value="Upload" onclick="document.getElementById('AsyncUpload1').click(); return false;" />
                        <telerik:RadAsyncUpload ID="AsyncUpload1" runat="server" OnClientFileUploaded="UploadFileSelected" style="display:NONE;" />
                        <asp:Button ID="btnUploadTrigger" runat="server" Text="Upload" style="display:NONE;" />
                    </td></tr>
                    <tr><td><asp:Button ID="btnDeleteProject" runat="server" Text="Delete" OnClientClick="return ConfirmDelete();" /></td></tr>
                    <tr><td><asp:TextBox ID="txtRenameTo" runat="server" style="display:NONE;" /><asp:Button ID="btnRenameProject" runat="server" Text="Rename" OnClientClick="return PromptProjectName('txtRenameTo', 'Rename');" /></td></tr>
                    <tr><td><asp:TextBox ID="txtCopyTo" runat="server" style="display:NONE;" /><asp:Button ID="btnCopyProject" runat="server" Text="Copy" OnClientClick="return PromptProjectName('txtCopyTo', 'Copy');" /></td></tr>
                </table>
            </div>
            <telerik:RadGrid ID="grid_projects" runat="server" AllowSorting="true">
                <MasterTableView>
                    <Columns>
                        <telerik:GridBoundColumn DataField="icon" UniqueName="icon" HeaderText="" />
                        <telerik:GridBoundColumn DataField="projects" UniqueName="projects" HeaderText="" />
                        <telerik:GridBoundColumn DataField="project_size" UniqueName="project_size" HeaderText="Size" />
                        <telerik:GridBoundColumn DataField="page_count" UniqueName="page_count" HeaderText="Pages" />
                        <telerik:GridBoundColumn DataField="date_created" UniqueName="date_created" HeaderText="Created" />
                        <telerik:GridBoundColumn DataField="date_modified" UniqueName="date_modified" HeaderText="Modified" />
                        <telerik:GridBoundColumn DataField="status" UniqueName="status" HeaderText="" />
                        <telerik:GridBoundColumn DataField="hostedemail" UniqueName="hostedemail" HeaderText="Account" />
                        <telerik:GridBoundColumn DataField="hostedstatus" UniqueName="hostedstatus" HeaderText="Status" />
                    </Columns>
                </MasterTableView>
            </telerik:RadGrid>
            <asp:LinkButton ID="lnkShowMoreProjects" runat="server" Text="Show More Projects" />
            <div id="divBackupMsg" runat="server"></div>
            <div id="divCode" runat="server"></div>
        </div>
    </div>
    <telerik:RadWindowManager ID="RadWindowManager" runat="server" />
    </form>
</body>
</html>
