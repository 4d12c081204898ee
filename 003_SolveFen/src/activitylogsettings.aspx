<%@ Page Inherits="SolveFen.ActivityLogSettings" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Activity Log Settings</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <p><a id="lnkBacktoReports" runat="server">Back to the Activity Log</a></p>
    <p style="font-size:14pt;">Activity Log Settings</p>
    <p>Tick the actions to record in the log. An e-mail address beside an action is sent a message each time it happens.</p>
    <div id="divEvents" runat="server"></div>
    <p>E-mail from: <asp:TextBox ID="txtFromEmail" runat="server" Width="250" /></p>
    <p><input type="submit" value="Save" /></p>
    </form>
</body>
</html>
