// Client functions of the project pages: <project>/default.aspx (a copy of _engine/default_project.aspx),
// <project>/page.aspx (the page frame) and <project>/editor.aspx.

// The project's name: the name of the folder that holds this page.
function ProjectName() {
    var parts = location.pathname.split('/');
    return decodeURIComponent(parts[parts.length - 2]);
}

// Posts fields (with the project name) to the engine's ajax page; done gets the response text.
function ajaxaction(fields, done) {
    var x = new XMLHttpRequest(), body = 'projectname=' + encodeURIComponent(ProjectName());
    Object.keys(fields).forEach(function (k) { body += '&' + k + '=' + encodeURIComponent(fields[k]); });
    x.open('POST', '../_engine/ajaxaction.aspx', true);
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.onload = function () { if (done) done(x.responseText); };
    x.send(body);
}

// The session has ended: the project's default.aspx starts it again, then url is loaded.
function ReloadSessionandPage(project, url) {
    var x = new XMLHttpRequest();
    x.open('GET', '../' + encodeURIComponent(project) + '/default.aspx', true);
    x.onload = function () { location.replace(url); };
    x.send();
}

// FRAMES format: the page frame and the contents take the height left in the window, then the layout shows.
function window_resize() {
    var main = document.getElementById('tblmain');
    var parts = [document.getElementById('divpage'), document.getElementById('divTreeContainer')];
    parts.forEach(function (el) { el.style.height = '0px'; });
    var left = window.innerHeight - main.getBoundingClientRect().bottom;
    parts.forEach(function (el) { el.style.height = Math.max(100, left) + 'px'; });
    main.style.visibility = 'visible';
}

// Started on load for authors (Enterprise edition); the authoring jobs' periodic checks belong here.
function Timer() {
}

// A window is dragged by its title bar: BeginMove on mousedown, then the body's mouse handlers.
var moving = null;
function BeginMove(el, e) {
    moving = { el: el, x: e.clientX - el.offsetLeft, y: e.clientY - el.offsetTop };
}
function startMoving(e) {
    if (!moving) return;
    moving.el.style.left = (e.clientX - moving.x) + 'px';
    moving.el.style.top = (e.clientY - moving.y) + 'px';
}
function stopMoving() {
    moving = null;
}

// Shows one of the panels of the contents area: 0 contents, 1 index, 2 search.
function showContentsPanel(n) {
    [['divTreeContainer', 'tdcontentslabel'], ['divindex', 'tdindexlabel'], ['divSearchTab', 'tdsearchtablabel']].forEach(function (ids, i) {
        ids.forEach(function (id) { var el = document.getElementById(id); if (el) el.style.display = i === n ? '' : 'none'; });
    });
    var close = document.getElementById('tdCloseContentsWindow');
    if (close) close.style.display = n ? '' : 'none';
}
function DisplayContents() {
    showContentsPanel(0);
}

// Shows a page: in the page frame (FRAMES) or as the whole project page (FLAT); url is a page's external URL.
function loadpage(id, url) {
    var frame = document.getElementById('frame_page');
    if (frame) frame.src = url || 'page.aspx?pageid=' + encodeURIComponent(id);
    else location.href = url || 'default.aspx?pageid=' + encodeURIComponent(id);
}

// The page frame shows page id: select it in the contents and show its name.
function HighlightPage(id) {
    var node = $find('RadTreeView1').findNodeByValue(id);
    if (!node) return;
    for (var p = node.get_parent(); p && p.expand; p = p.get_parent()) p.expand();
    node.select();
    var name = document.getElementById('VarPageName');
    if (name) name.innerHTML = node.get_text();
}

// Contents tree: a click shows the node's page, except for grayed nodes and the Admin folder.
function onNodeClicking(sender, args) {
    var node = args.get_node();
    if (node.get_cssClass() === 'GrayedTreeNode' || node.get_value().toUpperCase() === '=ADMIN=') {
        args.set_cancel(true);
        return;
    }
    loadpage(node.get_value(), node.get_attributes().getAttribute('externalURL'));
}

function onNodeDropping(sender, args) {
}

// A renamed node keeps its first name for the server's save.
function OnNodeEditing(sender, args) {
    var attributes = args.get_node().get_attributes();
    if (!attributes.getAttribute('RenamedFrom')) attributes.setAttribute('RenamedFrom', args.get_node().get_text());
    ShowSaveContents();
}

function contextMenuItemClicking(sender, args) {
    var item = args.get_menuItem().get_value(), node = args.get_node();
    if (item === 'rename') node.startEdit();
    else if (item === 'add') ShowAddForm();
    else if (item === 'delete') DeleteSelectedPage();
    else if (item === 'properties') ShowPageProperties('Page Properties');
}

// Moves the selected node up, down, left (out of its folder) or right (into the node above).
function MoveNode(dir) {
    var node = $find('RadTreeView1').get_selectedNode();
    if (!node) return;
    var parent = node.get_parent(), nodes = parent.get_nodes(), i = node.get_index();
    if (dir === 'up' && i > 0) nodes.insert(i - 1, node);
    else if (dir === 'down' && i < nodes.get_count() - 1) nodes.insert(i + 1, node);
    else if (dir === 'right' && i > 0) nodes.getNode(i - 1).get_nodes().add(node);
    else if (dir === 'left' && parent.get_parent) parent.get_parent().get_nodes().insert(parent.get_index() + 1, node);
    else return;
    ShowSaveContents();
}

function ShowSaveContents() {
    document.getElementById('divSaveContents').style.display = '';
}

// Page properties window (_engine/system_PageProperties.htm in divproperties).
function ShowPageProperties(name) {
    document.getElementById('divPagePropertiesTitle').innerHTML = name;
    document.getElementById('divPageProperties').style.display = '';
}
function ClosePageProperties() {
    document.getElementById('divPageProperties').style.display = 'none';
}

function ShowAddForm() {
    radopen('../_engine/addpage.aspx?projectname=' + encodeURIComponent(ProjectName()), 'AddPage');
}

// Authoring: page editing, saving, publishing and deleting are filled in by their jobs.
function EditPage() {
}
function Save(mode) {
}
function PublishPage() {
}
function DeleteDraft() {
}
function DeleteSelectedPage() {
}

// Admin toolbar.
function changeskin(current) {
    var skin = document.getElementById('LstSkins').value;
    if (skin === 'More Skins...') radopen('../_engine/tools_skins.aspx?projectname=' + encodeURIComponent(ProjectName()), 'Tools');
    else if (skin !== '' && skin !== current) location.href = 'default.aspx?skin=' + encodeURIComponent(skin);
}
function ShowTools(project) {
    radopen('../_engine/tools.aspx?projectname=' + encodeURIComponent(project), 'Tools');
}
function ShowPublish(project) {
    radopen('../_engine/publish.aspx?projectname=' + encodeURIComponent(project), 'Publish');
}
function SetHostedEdition() {
    ajaxaction({ action: 'CHANGEHOSTEDEDITION', edition: document.getElementById('lstHostedEdition').value }, function () { location.reload(); });
}

// The stylesheet editor (tools_Styles.aspx) in a dialog, showing the skin's stylesheet.
function EditStyleSheet(skin) {
    radopen('../_engine/tools_Styles.aspx?projectname=' + encodeURIComponent(ProjectName()) + '&stylesheet=SKIN&skin=' + encodeURIComponent(skin), 'Styles');
}
