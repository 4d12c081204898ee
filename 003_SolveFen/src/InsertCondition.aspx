<%@ Page Inherits="SolveFen.InsertCondition" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Insert Condition</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <div id="divInsertCondition" runat="server">
        <div id="divSkinTab" runat="server">
            <h4>Show the content in these skins</h4>
            <asp:CheckBoxList ID="CheckBoxList1" runat="server" />
            <asp:Button ID="btnInsert" runat="server" Text="Insert" />
        </div>
        <div id="divUsernameTab" runat="server">
            <h4>Show the content to these users</h4>
            <asp:CheckBoxList ID="chkUsers" runat="server" />
            <asp:Button ID="btnInsertUserCondition" runat="server" Text="Insert" />
        </div>
        <div id="divSQLTab" runat="server">
            <h4>Show the content to the users that this SQL statement returns (column [username])</h4>
            <textarea id="txtSQLStatement" runat="server" rows="4" cols="50"></textarea>
            <asp:Button ID="btnInsertSQLCondition" runat="server" Text="Insert" />
        </div>
    </div>
    </form>
</body>
</html>
