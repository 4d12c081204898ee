<%@ Page Inherits="SolveFen.editor" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Editor</title>
    <link href="../_engine/appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="../_engine/engine.js"></script>
    <script type="text/javascript" src="../_engine/project.js"></script>
</head>
<body id="body" runat="server">
    <form id="Form1" runat="server">
    <div id="divMain" runat="server">
        <input type="hidden" id="txtRegionName" runat="server" />
        <input type="hidden" id="txtaction" runat="server" />
        <input type="hidden" id="txtEditType" runat="server" />
        <input type="hidden" id="txtOriginalEditorHTML" runat="server" />
        <table id="tblheader" runat="server" cellpadding="4" style="width:100%">
            <tr id="trMessage" runat="server" style="display:none">
                <td id="tdMessage" runat="server" colspan="3"></td>
            </tr>
            <tr>
                <td id="tdName" runat="server">Name: <input type="text" id="txtName" runat="server" size="30" /></td>
                <td id="tdRegion" runat="server">Region:
                    <asp:DropDownList ID="lstSkinRegion" runat="server" AutoPostBack="true">
                        <asp:ListItem Value="tdheader">Header</asp:ListItem>
                        <asp:ListItem Value="tdcontentsheader">Contents Header</asp:ListItem>
                        <asp:ListItem Value="tdcontentsfooter">Contents Footer</asp:ListItem>
                        <asp:ListItem Value="tdpageheader">Page Header</asp:ListItem>
                        <asp:ListItem Value="tdpagefooter">Page Footer</asp:ListItem>
                        <asp:ListItem Value="tdfooter">Footer</asp:ListItem>
                    </asp:DropDownList>
                </td>
                <td align="right">
                    <telerik:RadButton ID="btnEditStyles" runat="server" Text="Edit Styles" AutoPostBack="false" />
                    <telerik:RadButton ID="btnCancel" runat="server" Text="Cancel" />
                    <telerik:RadButton ID="btnSave" runat="server" Text="Save" />
                </td>
            </tr>
        </table>
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadEditor ID="editor1" runat="server" />
    </div>
    </form>
</body>
</html>
