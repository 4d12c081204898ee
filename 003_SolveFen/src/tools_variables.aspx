<%@ Page Inherits="SolveFen.tools_variables" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Variables</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="tools_variables.js"></script>
</head>
<body style="margin:10px;">
    <form id="Form1" runat="server">
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">Variables</span></td>
            <td style="text-align:right;"><input id="btnadd" runat="server" type="button" value="Add Variable" /></td>
        </tr>
        <tr><td colspan="2"><span id="spanMessage" runat="server"></span></td></tr>
        <tr><td colspan="2"><div id="divList" runat="server"></div></td></tr>
    </table>
    </form>
</body>
</html>
