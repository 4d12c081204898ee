<%@ Page Inherits="SolveFen.tools_users" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Users</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="tools_users.js"></script>
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">Users</span></td>
            <td style="text-align:right;"><input id="btnadd" runat="server" type="button" value="Add User" /></td>
        </tr>
        <tr id="trmessage" runat="server" style="display:NONE;"><td colspan="2"></td></tr>
        <tr>
            <td colspan="2">
                <table style="width:100%;table-layout:fixed;" cellspacing="0" cellpadding="0">
                    <tr style="font-weight:bold;">
                        <td style="width:44px;"></td>
                        <td style="width:175px;"><a href="#" onclick="SortUsers('username');return false;">Username</a></td>
                        <td style="width:175px;"><a href="#" onclick="SortUsers('fullname');return false;">Full Name</a></td>
                        <td style="width:100px;"><a href="#" onclick="SortUsers('author');return false;">Author</a></td>
                        <td><a href="#" onclick="SortUsers('securitygroup');return false;">Security Group</a></td>
                    </tr>
                </table>
            </td>
        </tr>
        <tr><td colspan="2"><div id="divList" runat="server"></div></td></tr>
    </table>
    </form>
</body>
</html>
