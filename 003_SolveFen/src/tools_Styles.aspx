<%@ Page Inherits="SolveFen.tools_Styles" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Stylesheets</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <style type="text/css">
        .rtsUL { list-style: none; margin: 0; padding: 0; }
        .rtsLI { display: inline-block; padding: 4px 10px; border: 1px solid #cccccc; border-bottom: 0; }
        .rtsSelected { background: #cde6fa; }
        .rtsDisabled { color: #aaaaaa; }
    </style>
    <script type="text/javascript" src="tools_styles.js"></script>
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <input id="txtInitialContent" runat="server" type="hidden" />
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">Stylesheets</span></td>
            <td style="text-align:right;"><asp:Button ID="btnapply" runat="server" Text="Apply" /> <asp:Button ID="btnsave" runat="server" Text="Save" /></td>
        </tr>
        <tr><td colspan="2">
            <telerik:RadTabStrip ID="RadTabStrip1" runat="server">
                <Tabs>
                    <telerik:RadTab Text="Page Styles" Value="PAGE" Selected="true" />
                    <telerik:RadTab Text="Application Styles" Value="APP" />
                    <telerik:RadTab Text="Skin Styles" Value="SKIN" />
                </Tabs>
            </telerik:RadTabStrip>
        </td></tr>
        <tr id="trstyles" runat="server"><td colspan="2"><textarea id="txtstyles" runat="server" style="width:100%;height:400px;font-family:monospace;"></textarea></td></tr>
    </table>
    </form>
</body>
</html>
