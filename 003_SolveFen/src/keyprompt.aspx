<%@ Page Inherits="SolveFen.keyprompt" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Activation</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table cellpadding="4">
        <tr>
            <td id="tdMessage" runat="server" colspan="2">Days remaining in your evaluation: <span id="spanDaysRemaining" runat="server"></span></td>
        </tr>
        <tr id="trActivateMessage" runat="server">
            <td colspan="2">To activate, enter your activation key below.</td>
        </tr>
        <tr>
            <td>Activation Key:</td>
            <td><input id="txtActivationKey" runat="server" type="text" size="24" />
                <input id="btnActivateNow" runat="server" type="button" value="Activate Now" />
                <span id="spanProductKeyMsg" runat="server"></span></td>
        </tr>
        <tr id="trNamedUsersKey" runat="server">
            <td>Named Users Key:</td>
            <td><input id="txtNamedUsersKey" runat="server" type="text" size="24" />
                <span id="spanNamedUserskeyMsg" runat="server"></span></td>
        </tr>
        <tr id="trAuthorsKey" runat="server">
            <td>Authors Key:</td>
            <td><input id="txtAuthorsKey" runat="server" type="text" size="24" />
                <span id="spanAuthorsKeyMsg" runat="server"></span></td>
        </tr>
        <tr id="trEditionList" runat="server">
            <td>Evaluate:</td>
            <td><select id="lstEvalEdition" runat="server">
                    <option value="Lite Edition">Lite Edition</option>
                    <option value="Standard Edition">Standard Edition</option>
                    <option value="Professional Edition">Professional Edition</option>
                    <option value="Enterprise Edition" selected="selected">Enterprise Edition</option>
                </select>
                <input id="btnEvaluate" runat="server" type="button" value="Evaluate" /></td>
        </tr>
    </table>
    </form>
</body>
</html>
