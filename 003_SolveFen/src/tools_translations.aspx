<%@ Page Inherits="SolveFen.tools_translations" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Translations</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">Translations</span></td>
            <td style="text-align:right;"><input type="submit" value="Save" /></td>
        </tr>
        <tr id="trmessage" runat="server"><td id="Td1" runat="server" colspan="2">Type the text to show in place of each label; leave a label empty to keep its own text.</td></tr>
        <tr><td colspan="2"><div id="divList" runat="server"></div></td></tr>
    </table>
    </form>
</body>
</html>
