<%@ Page Inherits="SolveFen.tools" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Tools</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <style type="text/css">
        body { margin: 10px; }
        .ToolsLink { font-size: 11pt; color: #49a4ea; text-decoration: none; }
        .ToolsDescription { color: #777777; font-size: 8pt; }
        #tdlinks td { padding: 3px 6px; vertical-align: top; }
    </style>
    <script type="text/javascript" src="engine.js"></script>
    <script type="text/javascript" src="project.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" style="width:100%;">
        <tr>
            <td id="tdlinks" runat="server">
                <table>
                <tr id="trToolsBackup" runat="server">
                    <td><asp:ImageButton ID="imgbackup" runat="server" ImageUrl="images/save.png" Width="24" Height="24" AlternateText="Backup" /></td>
                    <td><asp:LinkButton ID="LinkBackup" runat="server" Text="Backup" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Zip the project into a backup file.</span></td>
                </tr>
                <tr id="trToolsUsers" runat="server">
                    <td><asp:ImageButton ID="imgusers" runat="server" ImageUrl="images/ProjectIcon.png" Width="24" Height="24" AlternateText="Users" /></td>
                    <td><asp:LinkButton ID="LinkUsers" runat="server" Text="Users" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Add, edit and delete the users of this project.</span></td>
                </tr>
                <tr id="trToolsVariables" runat="server">
                    <td><asp:ImageButton ID="imgvariables" runat="server" ImageUrl="images/edit.png" Width="24" Height="24" AlternateText="Variables" /></td>
                    <td><asp:LinkButton ID="linkVariables" runat="server" Text="Variables" CssClass="ToolsLink" /><br /><span class="ToolsDescription">List and delete the project's variables.</span></td>
                </tr>
                <tr id="trToolsPageTemplates" runat="server">
                    <td><asp:ImageButton ID="imgPageTemplates" runat="server" ImageUrl="images/tree_page.png" Width="24" Height="24" AlternateText="Page Templates" /></td>
                    <td><asp:LinkButton ID="LinkPageTemplates" runat="server" Text="Page Templates" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Manage the templates of new pages.</span></td>
                </tr>
                <tr id="trToolsTranslation" runat="server">
                    <td><asp:ImageButton ID="ImgTranslation" runat="server" ImageUrl="images/edit.png" Width="24" Height="24" AlternateText="Translation" /></td>
                    <td><asp:LinkButton ID="linkTranslation" runat="server" Text="Translation" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Translate the labels of the help system.</span></td>
                </tr>
                <tr id="trToolsMoreTools" runat="server">
                    <td><asp:ImageButton ID="ImgMoreTools" runat="server" ImageUrl="images/toc_properties.png" Width="24" Height="24" AlternateText="More Tools" /></td>
                    <td><asp:LinkButton ID="LinkMoreTools" runat="server" Text="More Tools" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Reset page views and ratings, set the default font size.</span></td>
                </tr>
                <tr id="trToolsProperties" runat="server">
                    <td><asp:ImageButton ID="imgProperties" runat="server" ImageUrl="images/toc_properties.png" Width="24" Height="24" AlternateText="Properties" /></td>
                    <td><asp:LinkButton ID="linkProperties" runat="server" Text="Properties" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Project properties: skin, start page, format, mail.</span></td>
                </tr>
                <tr id="trToolsSecurityGroups" runat="server">
                    <td><asp:ImageButton ID="imgSecurityGroups" runat="server" ImageUrl="images/projectlock.png" Width="24" Height="24" AlternateText="Security Groups" /></td>
                    <td><asp:LinkButton ID="LinkSecurityGroups" runat="server" Text="Security Groups" CssClass="ToolsLink" /><br /><span class="ToolsDescription">What each group of users may do.</span></td>
                </tr>
                <tr id="trToolsSkins" runat="server">
                    <td><asp:ImageButton ID="imgSkins" runat="server" ImageUrl="images/ProjectIcon.png" Width="24" Height="24" AlternateText="Skins" /></td>
                    <td><asp:LinkButton ID="linkSkins" runat="server" Text="Skins" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Manage the skins of the help system.</span></td>
                </tr>
                <tr id="trToolsStyles" runat="server">
                    <td><asp:ImageButton ID="imgStyles" runat="server" ImageUrl="images/edit.png" Width="24" Height="24" AlternateText="Styles" /></td>
                    <td><asp:LinkButton ID="linkStyles" runat="server" Text="Styles" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Edit the stylesheets.</span></td>
                </tr>
                <tr id="trToolsAbout" runat="server">
                    <td><asp:ImageButton ID="ImgAbout" runat="server" ImageUrl="images/help.png" Width="24" Height="24" AlternateText="About" /></td>
                    <td><asp:LinkButton ID="linkAbout" runat="server" Text="About" CssClass="ToolsLink" /><br /><span class="ToolsDescription">Edition, evaluation and activation keys.</span></td>
                </tr>
                </table>
            </td>
        </tr>
    </table>
    </form>
</body>
</html>
