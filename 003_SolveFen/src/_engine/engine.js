// Client functions shared by the engine's pages and the project pages.

// Opens url in a new browser window of the given size.
function openNewWindow(url, width, height) {
    return window.open(url, "_blank", "width=" + width + ",height=" + height + ",resizable=yes,scrollbars=yes");
}

// Publish dialog: deletes a published folder of the project (ajax DELETEPUBLISHFOLDER), then shows the dialog again.
function DeletePublishFolder(project, folder) {
    var x = new XMLHttpRequest();
    x.open('POST', '../_engine/ajaxaction.aspx', true);
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.onload = function () { location.reload(); };
    x.send('action=DELETEPUBLISHFOLDER&projectname=' + encodeURIComponent(project) + '&foldername=' + encodeURIComponent(folder));
}

// Project properties (tools_Properties.aspx): a click in the contents tree makes that page the start page.
function SelectStartPage(sender, args) {
    document.getElementById('txtStartPage').value = args.get_node().get_value();
}

// The session has ended: the project's default.aspx starts it again, then url is loaded.
function ReloadSessionandPage(project, url) {
    var x = new XMLHttpRequest();
    x.open('GET', '../' + encodeURIComponent(project) + '/default.aspx', true);
    x.onload = function () { location.replace(url); };
    x.send();
}

// The dialog (radopen) that holds this page, for dialog pages without the Telerik script.
function getRadWindow() {
    return window.frameElement ? window.frameElement.radWindow : null;
}

// Add Page dialog: Enter with no page name typed posts nothing.
function AddPageKeyPress(value, e) {
    return !(e.keyCode === 13 && value.trim() === '');
}

// Insert dialogs (InsertVariable.aspx, InsertPageObject.aspx): the item's HTML, given as a string or held in the clicked
// element's hidden input, goes back to the editor that opened the dialog.
function insertObject(item) {
    getRadWindow().close(typeof item === 'string' ? item : item.getElementsByTagName('input')[0].value);
}

// Insert Link dialog (linkpage.aspx): a link to the page selected in the tree, or to an anchor of the page.
function InsertLink() {
    var node = $find('TreeView_linkpage').get_selectedNode(), anchor = document.getElementById('txtAnchor').value.trim();
    if (document.getElementById('linktype').value === 'anchor') {
        if (anchor) getRadWindow().close('<a href="#' + anchor + '">' + anchor + '</a>');
    } else if (node) getRadWindow().close('<a href="default.aspx?pageid=' + node.get_value() + '">' + node.get_text() + '</a>');
    else alert('Select a page in the contents.');
}

// EmailPrompt.aspx: the dialog closes once the mail is sent, or on Cancel.
function CloseWindow() {
    var w = getRadWindow();
    if (w) w.close();
}
