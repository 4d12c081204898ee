<%@ Page Inherits="SolveFen.UpgradeProject" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Upgrade Project</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table cellpadding="4">
        <tr><td><span id="spanheading" runat="server" style="font-size:14pt;"><asp:Label ID="lblUpgradeProject" runat="server" /></span></td></tr>
        <tr><td id="tdlinks" runat="server"><a href="default.aspx">Manage Projects</a></td></tr>
        <tr><td id="tdbackup" runat="server"><asp:ImageButton ID="imgbackup" runat="server" ImageUrl="images/save.png" Width="24" Height="24" AlternateText="Backup" /> Back up the project's folder before it is upgraded.</td></tr>
        <tr><td id="tdUpgradeDesc" runat="server">
            <span id="spandesc" runat="server">This project was made with an earlier version. Upgrade copies its pages, contents, users and data into the new format; the old files go into the project's "old files" folder.<br/><br/></span>
            <asp:Button ID="btnUpgrade" runat="server" Text="Upgrade" />
        </td></tr>
    </table>
    <div id="divMessage" runat="server"></div>
    <div id="DivProgress" runat="server"></div>
    </form>
</body>
</html>
