<%@ Page Inherits="SolveFen.tools_more" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>More Tools</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="4">
        <tr><td><span id="spanheading" runat="server" style="font-size:14pt;">More Tools</span></td></tr>
        <tr><td>
            <table id="tblMoreTools" runat="server" cellpadding="4">
                <tr><td id="tdResetPageViews" runat="server">Set the view count of every page to zero.</td>
                    <td><asp:Button ID="btnResetPageViews" runat="server" Text="Reset Page Views" /></td></tr>
                <tr><td id="tdResetRatings" runat="server">Clear the ratings of every page.</td>
                    <td><asp:Button ID="btnResetRatings" runat="server" Text="Reset Ratings" /></td></tr>
                <tr><td id="tdSetDefaultFontSize" runat="server">Default font size of the pages (pt):
                        <input id="txtDefaultFontSize" runat="server" type="text" size="4" /></td>
                    <td><asp:Button ID="btnSetDefaultFontSize" runat="server" Text="Set Default Font Size" /></td></tr>
                <tr><td id="tdGlobalReplace" runat="server" colspan="2"></td></tr>
            </table>
        </td></tr>
        <tr><td><span id="spanMessage" runat="server"></span></td></tr>
    </table>
    </form>
</body>
</html>
