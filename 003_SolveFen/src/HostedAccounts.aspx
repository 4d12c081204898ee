<%@ Page Inherits="SolveFen.HostedAccounts" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Hosted Accounts</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
    <script type="text/javascript" src="default.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager" runat="server" />
    <a href="default.aspx">Manage Projects</a>
    <p>
        <telerik:RadButton ID="btnShowAccountProjects" runat="server" Text="Show Projects" />
        <telerik:RadButton ID="btnShowAccountDetails" runat="server" Text="Account Details" AutoPostBack="false" OnClientClicked="ShowAccountDetails" />
        <telerik:RadButton ID="btnClearEmptyAccounts" runat="server" Text="Delete Empty Accounts" />
    </p>
    <telerik:RadGrid ID="grid_accounts" runat="server" AllowSorting="true">
        <MasterTableView>
            <Columns>
                <telerik:GridBoundColumn DataField="account" UniqueName="account" HeaderText="Account" />
                <telerik:GridBoundColumn DataField="status" UniqueName="status" HeaderText="Status" />
                <telerik:GridBoundColumn DataField="fullname" UniqueName="fullname" HeaderText="Name" />
                <telerik:GridBoundColumn DataField="company" UniqueName="company" HeaderText="Company" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
    <div id="divMessage" runat="server"></div>
    <telerik:RadWindowManager ID="RadWindowManager" runat="server" />
    </form>
</body>
</html>
