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

// FRAMES format: the page frame and the contents take the height left in the window, then the layout shows.
function window_resize() {
    var main = document.getElementById('tblmain');
    var parts = [document.getElementById('divpage'), document.getElementById('divTreeContainer')];
    parts.forEach(function (el) { el.style.height = '0px'; });
    var left = window.innerHeight - main.getBoundingClientRect().bottom;
    parts.forEach(function (el) { el.style.height = Math.max(100, left) + 'px'; });
    main.style.visibility = 'visible';
}

// Started on load for authors (Enterprise edition), then every 15 seconds: tells the server the page shown, keeps
// this user's page or contents lock, and locks or reloads the contents when another user holds or changed them.
function Timer() {
    var id = CurrentPageID();
    if (id && id !== ServerPageID) {
        ServerPageID = id;
        ajaxaction({ action: 'SETSERVERPAGEID', pageid: id, pageurl: CurrentPageURL() });
    }
    if (EditingPageID) ajaxaction({ action: 'REPORTACTIVEPAGE', activepageid: EditingPageID });
    else if (document.getElementById('divSaveContents').style.display === '') ajaxaction({ action: 'REPORTACTIVEPAGE', activecontents: 'true' });
    else ajaxaction({ action: 'GETCONTENTSSTATUS' }, function (r) {
        var locked = document.getElementById('imgLockedContents').style.display === '';
        if (r.indexOf('_locked_') >= 0) { if (!locked) document.getElementById('btnLockContents').click(); }
        else if (locked || r.indexOf('_need update_') >= 0) document.getElementById('btnReloadContents').click();
    });
    setTimeout(Timer, 15000);
}
var ServerPageID = '', EditingPageID = '';

// The page shown: the selected node of the contents, and its external URL.
function CurrentPageID() {
    var node = $find('RadTreeView1') && $find('RadTreeView1').get_selectedNode();
    return node ? node.get_value() : '';
}
function CurrentPageURL() {
    var node = $find('RadTreeView1') && $find('RadTreeView1').get_selectedNode();
    return node && node.get_attributes().getAttribute('externalURL') || '';
}

// The text that the engine's ajax page put in its body.
function AjaxBody(text) {
    return new DOMParser().parseFromString(text, 'text/html').body.innerHTML;
}

// Shows the lock message in an ajax answer; true when there is one.
function LockMessage(text) {
    var m = /<lock_message>([\s\S]*)<\/lock_message>/.exec(text);
    if (m) alert(m[1]);
    return !!m;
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

// A drop posts back to the server (RadTreeView1_HandleDrop), unless another user holds the contents.
function onNodeDropping(sender, args) {
    if (document.getElementById('imgLockedContents').style.display === '') {
        alert('The contents is being edited by another user.');
        args.set_cancel(true);
    }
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
    var save = document.getElementById('divSaveContents');
    if (save.style.display === '') return;
    save.style.display = '';
    ajaxaction({ action: 'CONTENTSLOCKSTATUS', prop: 'EDITCONTENTS' }, function (r) {
        var update = r.indexOf('_need update_') >= 0;
        if (update) alert('Another user changed the contents: they are reloaded.');
        if (LockMessage(r) || update) document.getElementById('btnReloadContents').click();
    });
}

// Page properties window (_engine/system_PageProperties.htm in divproperties).
// The fields show the selected node's values; Set_Property puts a changed value on the node for Save Contents.
function ShowPageProperties(name) {
    var node = $find('RadTreeView1').get_selectedNode();
    if (!node) { alert('Select a page in the contents first.'); return; }
    var a = node.get_attributes(), field = function (id) { return document.getElementById(id); };
    field('lstPageStatus').value = a.getAttribute('NewStatus') || node.get_cssClass().replace(/^TreeNode_status_/i, '');
    field('lstPageType').value = a.getAttribute('pagetype') || '';
    field('lstPageType').data = field('lstPageType').selectedIndex;
    field('lstPageIcon').value = node.get_imageUrl().replace(/^images\//, '') || '[Auto]';
    if (field('lstPageIcon').selectedIndex < 0) field('lstPageIcon').selectedIndex = 0;
    field('lstLargeIcon').value = a.getAttribute('LargeIcon') || '[Auto]';
    field('txtPageKeywords').value = a.getAttribute('keywords') || '';
    ['skinhide', 'skinlock'].forEach(function (box) {
        var skins = ',' + (a.getAttribute(box === 'skinhide' ? 'HiddenSkins' : 'LockedSkins') || '') + ',';
        [].forEach.call(document.getElementsByName(box), function (c) { c.checked = skins.indexOf(',' + c.value + ',') >= 0; });
    });
    document.getElementById('divPagePropertiesTitle').innerHTML = name;
    document.getElementById('divPageProperties').style.display = '';
}
function Set_Property(prop) {
    var node = $find('RadTreeView1').get_selectedNode(), a = node.get_attributes(), value = '';
    if (prop === 'status') {
        value = document.getElementById('lstPageStatus').value;
        a.setAttribute('NewStatus', value || 'none');
        node.set_cssClass(value ? 'TreeNode_status_' + value : '');
    } else if (prop === 'type') {
        var list = document.getElementById('lstPageType');
        if (list.value === '(Edit List)') {
            list.selectedIndex = list.data || 0;
            radopen('../_engine/editlist.aspx?projectname=' + encodeURIComponent(ProjectName()) + '&dataset=_PageType&fieldname=_PageType', 'EditList');
            return;
        }
        list.data = list.selectedIndex;
        a.setAttribute('pagetype', list.value);
        a.setAttribute('NewPageType', list.value || 'none');
    } else if (prop === 'keywords') {
        value = document.getElementById('txtPageKeywords').value;
        a.setAttribute('keywords', value);
        a.setAttribute('NewKeywords', value || 'none');
    } else if (prop === 'pageicon') {
        value = document.getElementById('lstPageIcon').value;
        node.set_imageUrl(value === '[Auto]' ? '' : 'images/' + value);
        if (value === '[Auto]') a.removeAttribute('ExpandedImageUrl'); else a.setAttribute('ExpandedImageUrl', 'images/' + value);
    } else if (prop === 'largeicon') {
        value = document.getElementById('lstLargeIcon').value;
        if (value === '[Auto]') a.removeAttribute('LargeIcon'); else a.setAttribute('LargeIcon', value);
    } else {
        value = [].filter.call(document.getElementsByName(prop), function (c) { return c.checked; }).map(function (c) { return c.value; }).join(',');
        a.setAttribute(prop === 'skinhide' ? 'HiddenSkins' : 'LockedSkins', value);
    }
    ShowSaveContents();
}
// The column headings check or clear every skin's box.
function ToggleHideCheckboxes() {
    ToggleCheckboxes('skinhide');
}
function ToggleLockCheckboxes() {
    ToggleCheckboxes('skinlock');
}
function ToggleCheckboxes(name) {
    var boxes = document.getElementsByName(name), on = ![].every.call(boxes, function (c) { return c.checked; });
    [].forEach.call(boxes, function (c) { c.checked = on; });
    Set_Property(name);
}
// The page and large icon lists (EditIconList.aspx: upload, delete).
function EditIcons(type) {
    radopen('../_engine/EditIconList.aspx?projectname=' + encodeURIComponent(ProjectName()) + '&type=' + type, 'EditIconList');
}
function ClosePageProperties() {
    document.getElementById('divPageProperties').style.display = 'none';
}

function ShowAddForm() {
    ajaxaction({ action: 'CONTENTSLOCKSTATUS', prop: 'SHOWADDPAGEFORM' }, function (r) {
        if (!LockMessage(r)) radopen('../_engine/addpage.aspx?projectname=' + encodeURIComponent(ProjectName()), 'AddPage');
    });
}

// Authoring: the page opens in the editor unless another user edits it; Save writes it (a draft in draft mode).
function EditPage() {
    var id = CurrentPageID();
    if (!id) return;
    ajaxaction({ action: 'LOCKSTATUS', pageid: id }, function (r) {
        if (LockMessage(r)) return;
        ajaxaction({ action: 'GETEDITORHTML', pageid: id }, function (html) {
            EditingPageID = id;
            $find('editor1').set_html(AjaxBody(html));
            ShowEditor(true);
        });
    });
}
function ShowEditor(on) {
    ['divEditPageButton', 'divEditPageHeaderButton', 'divpage'].forEach(function (id) { document.getElementById(id).style.display = on ? 'none' : ''; });
    document.getElementById('diveditor').style.display = on ? '' : 'none';
}
function Save(mode) {
    var id = EditingPageID;
    ajaxaction({ action: 'SAVEPAGE', pageid: id, pagehtml: $find('editor1').get_html() }, function () {
        EditingPageID = '';
        ShowEditor(false);
        loadpage(id);
    });
}
function PublishPage() {
    ajaxaction({ action: 'PUBLISHPAGE', pageid: CurrentPageID() }, DraftDone);
}
function DeleteDraft() {
    if (confirm('Delete the draft of this page?')) ajaxaction({ action: 'DELETEDRAFTPAGE', pageid: CurrentPageID() }, DraftDone);
}
// The page has no draft now: its node loses the draft status, which the saved contents would keep from readers.
function DraftDone() {
    var node = $find('RadTreeView1').get_selectedNode();
    if (node && /^TreeNode_status_(New|Edit)Draft$/i.test(node.get_cssClass())) {
        node.set_cssClass('');
        document.getElementById('btnSaveContents').click();
    } else loadpage(CurrentPageID());
}
// The draft and the live page side by side, in a new window.
function CompareDraft() {
    ajaxaction({ action: 'GETCOMPAREHTML', pageid: CurrentPageID() }, function (r) {
        var m = /<drafthtml>([\s\S]*)<\/drafthtml><livehtml>([\s\S]*)<\/livehtml>/.exec(r) || ['', '', ''];
        var w = openNewWindow('', 1000, 600);
        w.document.write('<html><head><link href="pagestyles.css" rel="stylesheet" type="text/css"/></head><body><table style="width:100%"><tr><th>Draft</th><th>Live</th></tr><tr><td style="vertical-align:top;width:50%">' + m[1] + '</td><td style="vertical-align:top">' + m[2] + '</td></tr></table></body></html>');
        w.document.close();
    });
}
// Deletes the selected page and its subtree from the database, then from the contents, which are saved.
function DeleteSelectedPage() {
    var node = $find('RadTreeView1').get_selectedNode();
    if (!node || !confirm('Delete the page "' + node.get_text() + '" and the pages under it?')) return;
    ajaxaction({ action: 'CONTENTSLOCKSTATUS', prop: 'DELETEPAGE' }, function (r) {
        if (LockMessage(r)) return;
        ajaxaction({ action: 'DELETEPAGE', pageid: node.get_value() }, function () {
            node.get_parent().get_nodes().remove(node);
            document.getElementById('btnSaveContents').click();
        });
    });
}
// addpage.aspx made the page: it goes into the contents after the selected node and opens; Save Contents keeps it.
function AddPage(id, name, extpath, draftaction) {
    var tree = $find('RadTreeView1'), selected = tree.get_selectedNode(), node = new Telerik.Web.UI.RadTreeNode();
    node.set_text(name);
    node.set_value(id);
    if (extpath) node.get_attributes().setAttribute('externalURL', extpath);
    if (draftaction) node.set_cssClass('TreeNode_status_' + draftaction);
    if (selected && selected.get_parent()) selected.get_parent().get_nodes().insert(selected.get_index() + 1, node);
    else tree.get_nodes().add(node);
    node.select();
    ShowSaveContents();
    loadpage(id, extpath);
    ServerPageID = id;
    ajaxaction({ action: 'SETSERVERPAGEID', pageid: id, pageurl: extpath });
    var w = document.getElementsByName('AddPage')[0];
    if (w && w.radWindow) w.radWindow.close();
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
