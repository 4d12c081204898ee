<%@ Page Inherits="SolveFen.Orphaned_Pages" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Orphaned Pages</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <div id="divBacktoReports" runat="server"></div>
    <table id="tblwrapper" runat="server" cellpadding="4">
        <tr><td><h1>Orphaned Pages</h1>Pages that are not in the contents:</td></tr>
        <tr><td id="tdcontent" runat="server"><asp:CheckBoxList ID="CheckBoxList1" runat="server" /></td></tr>
        <tr><td><asp:Button ID="btnSelectAll" runat="server" Text="Select All" /> <asp:Button ID="btnAddtoContents" runat="server" Text="Add to Contents" /></td></tr>
    </table>
    </form>
</body>
</html>
