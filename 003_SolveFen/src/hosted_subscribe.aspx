<%@ Page Inherits="SolveFen.hosted_subscribe" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Subscribe</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <span id="spanActivate" runat="server" style="font-size:14pt;"></span>
    <ul>
        <li><a id="lnkLite" runat="server" href="https://payments.example/subscribe?edition=lite" target="_blank">Lite Edition</a></li>
        <li><a id="lnkStandard" runat="server" href="https://payments.example/subscribe?edition=standard" target="_blank">Standard Edition</a></li>
        <li><a id="lnkProfessional" runat="server" href="https://payments.example/subscribe?edition=professional" target="_blank">Professional Edition</a></li>
        <li><a id="lnkEnterprise" runat="server" href="https://payments.example/subscribe?edition=enterprise" target="_blank">Enterprise Edition</a></li>
    </ul>
    </form>
</body>
</html>
