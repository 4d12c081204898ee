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
// The contents' height is set outside their Ajax panel (RadAjaxPanel1), so that it stays when the panel updates.
function window_resize() {
    var main = document.getElementById('tblmain');
    var parts = [document.getElementById('divpage'), document.getElementById('divcontents')];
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
    showContentsTab('contents');
}

// Shows a page: in the page frame (FRAMES) or as the whole project page (FLAT); url is a page's external URL.
function loadpage(id, url) {
    if (url) url = url.replace(/\[project name\]/gi, encodeURIComponent(ProjectName())); // system reports' links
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

// Save Contents and Reload post the contents panel in the background: the Save Contents button hides.
function HideSaveContents() {
    document.getElementById('divSaveContents').style.display = 'none';
}
// Saves the contents (btnSaveContents_Click), then runs done.
function SaveContents(done) {
    var panel = $find('RadAjaxPanel1');
    panel.add_responseEnd(function saved() { panel.remove_responseEnd(saved); done(); });
    document.getElementById('btnSaveContents').click();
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
            DatasetDesigner();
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
        SaveContents(function () { loadpage(node.get_value()); });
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
// Deletes the selected page and its subtree from the database, then from the contents, which are saved; the frame
// then shows the deleted page's parent, or the first page of the contents.
function DeleteSelectedPage() {
    var node = $find('RadTreeView1').get_selectedNode();
    if (!node || !confirm('Delete the page "' + node.get_text() + '" and the pages under it?')) return;
    ajaxaction({ action: 'CONTENTSLOCKSTATUS', prop: 'DELETEPAGE' }, function (r) {
        if (LockMessage(r)) return;
        ajaxaction({ action: 'DELETEPAGE', pageid: node.get_value() }, function () {
            var parent = node.get_parent();
            parent.get_nodes().remove(node);
            var next = parent.select ? parent : $find('RadTreeView1').get_nodes().getNode(0);
            SaveContents(function () { if (next) loadpage(next.get_value(), next.get_attributes().getAttribute('externalURL')); });
        });
    });
}
// addpage.aspx made the page: it goes into the contents after the selected node, the contents are saved, and it opens.
function AddPage(id, name, extpath, draftaction) {
    var tree = $find('RadTreeView1'), selected = tree.get_selectedNode(), node = new Telerik.Web.UI.RadTreeNode();
    node.set_text(name);
    node.set_value(id);
    if (extpath) node.get_attributes().setAttribute('externalURL', extpath);
    if (draftaction) node.set_cssClass('TreeNode_status_' + draftaction);
    if (selected && selected.get_parent()) selected.get_parent().get_nodes().insert(selected.get_index() + 1, node);
    else tree.get_nodes().add(node);
    node.select();
    SaveContents(function () { loadpage(id, extpath); });
    ServerPageID = id;
    ajaxaction({ action: 'SETSERVERPAGEID', pageid: id, pageurl: extpath });
    var w = document.getElementsByName('AddPage')[0];
    if (w && w.radWindow) w.radWindow.close();
}

// Admin toolbar.
function changeskin(current) {
    var skin = document.getElementById('LstSkins').value;
    if (skin === 'More Skins...') radopen('../_engine/tools_skins.aspx?projectname=' + encodeURIComponent(ProjectName()), 'Tools');
    else if (skin !== '' && skin !== current) ajaxaction({ action: 'CHANGESKIN', skin: skin }, function () { location.href = 'default.aspx'; });
}
function ShowTools(project) {
    radopen('../_engine/tools.aspx?projectname=' + encodeURIComponent(project), 'Tools').setSize(600, 560);
}
function ShowPublish(project) {
    radopen('../_engine/publish.aspx?projectname=' + encodeURIComponent(project), 'Publish').setSize(600, 560);
}
function SetHostedEdition() {
    ajaxaction({ action: 'CHANGEHOSTEDEDITION', edition: document.getElementById('lstHostedEdition').value }, function () { location.reload(); });
}

// Reading a project: login, search, index, contents tabs, comments and ratings.

// The inner HTML of the body that ajaxaction.aspx returns.
function ajaxbodyhtml(text) {
    return text.replace(/^[\s\S]*?<body[^>]*>|<\/body>[\s\S]*$/gi, '');
}

// The project page (default.aspx), seen from itself or from the page frame.
function projectwindow() {
    if (!document.getElementById('tblmain') && parent !== window && parent.document.getElementById('tblmain')) return parent;
    return window;
}

// Login link: the engine's login box in a dialog; it reloads the project when the user is known.
function Login() {
    var w = projectwindow();
    if (w !== window) return w.Login();
    radopen('../_engine/login.aspx?projectname=' + encodeURIComponent(ProjectName()), 'Login');
}

function project_logout() {
    var w = projectwindow();
    ajaxaction({ action: 'LOGOUT' }, function () { w.location.href = 'default.aspx'; });
}

// Search box: Enter searches.
function SearchKeyPress(text, e) {
    if ((e.keyCode || e.which) !== 13) return true;
    DisplaySearch(text, '', '');
    return false;
}

// Suggests the contents' page names that hold the typed text; prefix 'parent.' means the box is in the page frame.
function SearchSuggest(text, prefix) {
    var doc = prefix ? document.getElementById('frame_page').contentWindow.document : document;
    var box = doc.getElementById('divSuggest'), tree = window.$find ? $find('RadTreeView1') : null, seen = {};
    if (!box) return;
    box.innerHTML = '';
    text = text.trim().toLowerCase();
    if (text && tree) tree.get_allNodes().forEach(function (n) {
        var div = document.createElement('div');
        div.innerHTML = n.get_text();
        var name = div.textContent;
        if (seen[name] || name.toLowerCase().indexOf(text) < 0 || box.childNodes.length >= 10) return;
        seen[name] = true;
        var item = doc.createElement('div');
        item.textContent = name;
        item.onmousedown = function () { DisplaySearch(name, '', ''); };
        box.appendChild(item);
    });
    box.style.display = box.firstChild ? '' : 'none';
}

// Shows the results of page.aspx?pageid=_search_ in the page frame (FRAMES) or as the project page (FLAT);
// the next page opened from them highlights the searched text and has the Edit buttons that the results hid.
var searchHighlight = null, searchEditButtons = null;
function DisplaySearch(text, condition, filter) {
    var w = projectwindow();
    if (w !== window) return w.DisplaySearch(text, condition, filter);
    var query = 'pageid=_search_&searchtext=' + encodeURIComponent(text) + '&filter=' + encodeURIComponent(filter || '') + '&condition=' + encodeURIComponent(condition || '');
    var frame = document.getElementById('frame_page');
    if (!frame) {
        location.href = 'default.aspx?' + query;
        return;
    }
    document.getElementById('tdtransparency').innerHTML = 'Searching...';
    document.getElementById('tbltransparency').style.display = '';
    searchHighlight = { text: text, exact: condition === 'exactphrase' };
    if (!searchEditButtons) searchEditButtons = ['divEditPageButton', 'divEditPageHeaderButton'].map(function (id) { return document.getElementById(id).style.display; });
    frame.onload = function () {
        var page = frame.contentWindow;
        document.getElementById('tbltransparency').style.display = 'none';
        if (/pageid=_search_/i.test(page.location.search)) return;
        if (searchEditButtons) ['divEditPageButton', 'divEditPageHeaderButton'].forEach(function (id, i) { document.getElementById(id).style.display = searchEditButtons[i]; });
        searchEditButtons = null;
        if (!searchHighlight) return;
        if (page.highlightSearchTerms) page.highlightSearchTerms(searchHighlight.text, searchHighlight.exact);
        searchHighlight = null;
    };
    frame.src = 'page.aspx?' + query;
}

// Marks the searched words (or the exact phrase) in the page's text.
function highlightSearchTerms(text, exact) {
    var terms = (exact ? [text.trim()] : text.split(/\s+/)).filter(function (t) { return t; });
    if (!terms.length) return;
    var pattern = new RegExp('(' + terms.map(function (t) { return t.replace(/[.*+?^${}()|[\]\\]/g, '\\$&'); }).join('|') + ')', 'i');
    var walker = document.createTreeWalker(document.body, NodeFilter.SHOW_TEXT, null, false), nodes = [];
    while (walker.nextNode()) {
        if (!/^(SCRIPT|STYLE|TEXTAREA|OPTION)$/.test(walker.currentNode.parentNode.nodeName)) nodes.push(walker.currentNode);
    }
    nodes.forEach(function (node) {
        var parts = node.nodeValue.split(pattern);
        if (parts.length < 2) return;
        var list = document.createDocumentFragment();
        parts.forEach(function (part, i) {
            if (i % 2 === 0) { list.appendChild(document.createTextNode(part)); return; }
            var mark = document.createElement('span');
            mark.className = 'SearchResultsHighlight';
            mark.textContent = part;
            list.appendChild(mark);
        });
        node.parentNode.replaceChild(list, node);
    });
}

// Contents tabs ([contents tabs]): the selected tab shows its "down" cell.
function showContentsTab(name) {
    ['contents', 'index', 'search'].forEach(function (tab) {
        var up = document.getElementById('tab_' + tab + '_up'), down = document.getElementById('tab_' + tab + '_down');
        if (up) up.style.display = tab === name ? 'none' : '';
        if (down) down.style.display = tab === name ? '' : 'none';
    });
}

function DisplaySearchTab() {
    var w = projectwindow();
    if (w !== window) return w.DisplaySearchTab();
    showContentsPanel(2);
    showContentsTab('search');
}

// The keyword index (ajax INDEX) in the contents area.
function DisplayIndex() {
    var w = projectwindow();
    if (w !== window) return w.DisplayIndex();
    var index = document.getElementById('divindex');
    showContentsPanel(1);
    showContentsTab('index');
    ajaxaction({ action: 'INDEX' }, function (text) { index.innerHTML = ajaxbodyhtml(text); });
}

// Expands or collapses every folder of the contents.
function ExpandContents() {
    setContentsExpanded(true);
}
function CollapseContents() {
    setContentsExpanded(false);
}
function setContentsExpanded(on) {
    var w = projectwindow(), tree = w.$find ? w.$find('RadTreeView1') : null;
    if (tree) tree.get_allNodes().forEach(function (n) { if (n.get_nodes().get_count()) n.set_expanded(on); });
}

// Page comments ([comments]): a stored comment shows when the page is loaded again.
function ShowCommentBox() {
    document.getElementById('tblCommentWindow').style.display = '';
    document.getElementById('txtPageCommentBox').focus();
}
function AddPageComment(pageid, approve) {
    var text = document.getElementById('txtPageCommentBox').value;
    if (!text.trim()) return;
    ajaxaction({ action: 'ADDCOMMENT', pageid: pageid, comment: text }, function () {
        if (approve !== 'true') return location.reload();
        document.getElementById('tblCommentWindow').style.display = 'none';
        document.getElementById('trCommentThankyouMessage').style.display = '';
    });
}
function ChangeCommentStatus(id) {
    ajaxaction({ action: 'CHANGECOMMENTSTATUS', commentid: id, status: document.getElementById('lstcommentstatus' + id).value });
}
function DeleteComment(id) {
    if (!confirm('Delete this comment?')) return;
    ajaxaction({ action: 'DELETECOMMENT', commentid: id }, function () {
        var row = document.getElementById('trComment' + id);
        if (row) row.parentNode.removeChild(row);
    });
}

// Was this helpful ([was this helpful]): the answer and its reason are stored as a hidden comment.
function AddHelpfulComment(pageid, helpful, text) {
    var user = projectwindow().document.getElementById('txtactiveusername');
    ajaxaction({ action: 'ADDHELPFULCOMMENT', pageid: pageid, helpful: helpful, comment: text, username: user ? user.value : '' }, function () {
        document.getElementById('tblWasHelpfulComment').style.display = 'none';
        document.getElementById('tblNotHelpfulComment').style.display = 'none';
        document.getElementById('spanhelpfulmessage').style.display = '';
    });
}

// Rating ([rate page]): the red stars follow the mouse; a click stores the rating and shows the new average.
function ShowStarSelection(width) {
    document.getElementById('divredstars').style.width = width + 'px';
}
function HideStarSelection() {
    document.getElementById('divredstars').style.width = '1px';
}
function ProcessStarSelection(pageid, stars) {
    ajaxaction({ action: 'RATEPAGE', pageid: pageid, stars: stars }, function () { location.reload(); });
}

// Editor tools (editor1's <Tools>, named after their dialogs): each opens its dialog; the HTML that the dialog gives back
// when it closes goes into the editor.
document.addEventListener('DOMContentLoaded', function () {
    if (!window.Telerik || !Telerik.Web.UI.Editor) return;
    ['linkpage', 'InsertVariable', 'InsertCondition', 'InsertPageObject'].forEach(function (page) {
        Telerik.Web.UI.Editor.CommandList[page] = function (name, editor) {
            var w = radopen('../_engine/' + page + '.aspx?projectname=' + encodeURIComponent(ProjectName()));
            w.setSize(520, 480);
            w.add_close(function (sender, args) { if (args.get_argument()) editor.pasteHtml(args.get_argument()); });
        };
    });
});

// A pasted PNG image (a data: URL) is stored in the project's images folder (ajax SAVEPASTEIMAGE); the page refers to it there.
function PasteImages(editor, args) {
    var html = args.get_value(), images = html.match(/data:image\/png;base64,[^"']*/g) || [], left = images.length;
    if (!left) return;
    args.set_cancel(true);
    images.forEach(function (data, i) {
        var name = 'pasted_' + Date.now() + '_' + i + '.png';
        html = html.replace(data, 'images/' + name);
        ajaxaction({ action: 'SAVEPASTEIMAGE', ImageStream: data, filename: name }, function () { if (--left === 0) editor.pasteHtml(html); });
    });
}

// Skin region editor (editor.aspx?skin=): Edit Styles opens the skin's stylesheet in the styles page.
function EditStyleSheet(skin) {
    openNewWindow('../_engine/tools_Styles.aspx?projectname=' + encodeURIComponent(ProjectName()) + '&stylesheet=skin&skin=' + encodeURIComponent(skin), 900, 600);
}

// Datasets in a page (_Dataset.ProcessDataSet): the page's form Form1 posts the record action and id back to the page.
function DatasetAction(action, id) {
    var form = document.getElementById('Form1') || document.forms[0];
    form.txtdatasetaction.value = action;
    if (id !== undefined) form.txtdatasetid.value = id;
    form.submit();
}
function SaveRecord() {
    DatasetAction('save');
}
function CancelRecord() {
    DatasetAction('cancel');
}
function AddRecord() {
    DatasetAction('add', '');
}
function EditRecord(id) {
    DatasetAction('edit', id);
}
function DeleteRecord(id) {
    if (confirm('Delete this record?')) DatasetAction('delete', id);
}
// A dropdown's "(Edit List)" item opens its value list (editlist.aspx) in the project page's dialog; the choice before it stays.
function EditList(list, table) {
    if (list.value !== '(Edit List)') return;
    list.selectedIndex = +list.getAttribute('data') || 0;
    var w = window.radopen ? window : parent;
    w.radopen('../_engine/editlist.aspx?projectname=' + encodeURIComponent(ProjectName()) + '&dataset=' + encodeURIComponent(table) + '&fieldname=' + encodeURIComponent(list.id), 'EditList');
}
// A record's attachment or a file folder's file (ajax DELETEFILE); the record or the folder shows again.
function DeleteFile(project, folder, file, recordid) {
    if (!confirm('Delete the file "' + file + '"?')) return;
    ajaxaction({ action: 'DELETEFILE', foldername: folder, filename: file }, function () {
        if (recordid) EditRecord(recordid); else location.reload();
    });
}

// Dataset designer: in the editor a double click on a dataset form (table tbldataset_find, tbldataset_detail or
// tbldataset_summary...) or on one of its fields opens its property panel (_engine/Properties_Dataset*.aspx) in a dialog;
// the panel, whose parent is this page, changes DatasetElement in the editor.
var DatasetElement = null, DatasetTable = null;
function DatasetDesigner() {
    var doc = $find('editor1').get_document();
    if (!doc || doc.datasetDesigner) return;
    doc.datasetDesigner = true;
    doc.addEventListener('dblclick', function (e) {
        var el = e.target, table = el.closest && el.closest('table[id^="tbldataset_"]');
        if (!table) return;
        var field = /^(INPUT|SELECT|TEXTAREA)$/.test(el.nodeName) && el.id && !/^btn/i.test(el.id);
        var panel = field ? 'Field' : /^tbldataset_summary/i.test(table.id) ? 'Summary' : /^tbldataset_find$/i.test(table.id) ? 'Find' : 'Detail';
        DatasetElement = field ? el : table;
        DatasetTable = table;
        // a field pasted from the panel goes after the form's fields, in a find form before its Find button
        var fields = table.querySelector('td[id$="_fields"]'), search = fields && fields.querySelector('#btnsearch'), sel = doc.getSelection();
        if (fields) sel.selectAllChildren(fields);
        if (search) sel.getRangeAt(0).setEndBefore(search);
        if (sel.rangeCount) sel.collapseToEnd();
        radopen('../_engine/Properties_Dataset' + panel + '.aspx?projectname=' + encodeURIComponent(ProjectName()) + '&id=' + encodeURIComponent(table.id), 'DatasetProperties').setSize(460, 420);
    });
}
// The panels' functions (run in the dialog: parent is the project page).
function SetDatasetProperty(name, value) {
    var el = parent.DatasetElement;
    if (value === '' || value === false) el.removeAttribute(name);
    else el.setAttribute(name, value === true ? 'true' : value);
}
function InsertDatasetVar(text) {
    parent.$find('editor1').pasteHtml(text);
}
// The table or query whose fields the panel lists: the detail form's data source, or the find form's own query.
function DatasetSource() {
    var table = parent.DatasetTable, detail = table.ownerDocument.getElementById('tbldataset_detail');
    var query = /^tbldataset_find$/i.test(table.id) ? table.getAttribute('sqlquery') || '' : '';
    if (query && query.toUpperCase() !== '-DEFAULT-') return query;
    return detail ? detail.getAttribute('datasource') || '' : '';
}
function DatasetFieldList() {
    var type = /^tbldataset_find$/i.test(parent.DatasetTable.id) ? 'FIND' : 'DETAIL';
    parent.ajaxaction({ action: 'GETFIELDLIST', datasource: DatasetSource(), type: type }, function (r) {
        document.getElementById('divFieldList').innerHTML = parent.AjaxBody(r);
    });
}
function LoadDetailProperties() {
    var table = parent.DatasetTable;
    document.getElementById('prop_newtablename').value = table.getAttribute('datasource') || '';
    document.getElementById('prop_redirecturl').value = table.getAttribute('redirecturl') || '';
    parent.ajaxaction({ action: 'GETDATASOURCELIST', datasource: table.getAttribute('datasource') || '' }, function (r) {
        document.getElementById('divDataSource').innerHTML = parent.AjaxBody(r);
    });
    DatasetFieldList();
}
function SetProp_Detail_DataSource(value) {
    SetDatasetProperty('datasource', value);
    document.getElementById('prop_newtablename').value = value;
    DatasetFieldList();
}
function LoadFindProperties() {
    var table = parent.DatasetTable;
    document.getElementById('prop_sqlquery').value = table.getAttribute('sqlquery') || '-DEFAULT-';
    document.getElementById('prop_sortfield').value = table.getAttribute('sortfield') || '';
    document.getElementById('prop_showall').checked = /^true$/i.test(table.getAttribute('showall') || '');
    DatasetFieldList();
}
function LoadFieldProperties() {
    var field = parent.DatasetElement;
    document.getElementById('prop_fieldid').textContent = field.id;
    document.getElementById('prop_fieldrequired').checked = /^true$/i.test(field.getAttribute('fieldrequired') || '');
    document.getElementById('prop_fieldlocked').checked = /^true$/i.test(field.getAttribute('fieldlocked') || '');
    document.getElementById('prop_defaultvalue').value = field.getAttribute('defaultvalue') || '';
}
// A field of the table (or query) goes into the form at the editor's cursor: a find box in a find form.
function InsertExistingField(name, dbtype, type) {
    var find = type.toUpperCase() === 'FIND', id = (find ? 'find_' : '') + name, html;
    if (!find && dbtype === 'NTEXT') html = '<textarea id="' + id + '" name="' + id + '"></textarea>';
    else html = '<input id="' + id + '" name="' + id + '" type="' + (find ? 'text' : dbtype === 'BIT' ? 'checkbox' : dbtype === 'DATETIME' ? 'datex' : 'text') + '">';
    parent.$find('editor1').pasteHtml(name + ' ' + html + (find ? ' ' : '<br/>'));
}
// A new field: added to the table (ajax ADDFIELD; a table not made yet gets it on the page's first save) and to the form.
function AddDatasetField() {
    var name = document.getElementById('prop_fieldname').value.trim(), type = document.getElementById('prop_fieldtype').value;
    if (!name) return;
    var attrs = ' id="' + name + '" name="' + name + '"', html;
    if (type === 'memo') html = '<textarea' + attrs + '></textarea>';
    else if (type === 'list') html = '<select' + attrs + '></select>';
    else html = '<input' + attrs + ' type="' + (type === 'checkbox' || type === 'number' || type === 'datex' ? type : 'text') + '">';
    parent.$find('editor1').pasteHtml(name + ' ' + html + '<br/>');
    parent.ajaxaction({ action: 'ADDFIELD', datasettable: parent.DatasetTable.getAttribute('datasource') || '', fieldtype: type, fieldname: name }, DatasetFieldList);
}
function RenameField(table, field) {
    var to = prompt('Rename the field "' + field + '" to:', field);
    if (!to || to === field) return;
    parent.ajaxaction({ action: 'RENAMEFIELD', datasettable: table, oldfieldname: field, newfieldname: to }, function () {
        var el = parent.DatasetTable.ownerDocument.getElementById(field);
        if (el) { el.id = to; el.setAttribute('name', to); }
        DatasetFieldList();
    });
}
function DeleteField(table, field) {
    if (!confirm('Delete the field "' + field + '" and its values?')) return;
    parent.ajaxaction({ action: 'DELETEFIELD', datasettable: table, fieldname: field }, function () {
        var el = parent.DatasetTable.ownerDocument.getElementById(field);
        if (el) el.parentNode.removeChild(el);
        DatasetFieldList();
    });
}
function RenameDatasetTable() {
    var from = parent.DatasetTable.getAttribute('datasource') || '', to = document.getElementById('prop_newtablename').value.trim();
    if (!to || to === from) return;
    parent.ajaxaction({ action: 'RENAMETABLE', datasettable: from, newtablename: to }, function () {
        SetDatasetProperty('datasource', to);
        LoadDetailProperties();
    });
}
function DeleteDatasetTable() {
    var name = parent.DatasetTable.getAttribute('datasource') || '';
    if (!name || !confirm('Delete the table "' + name + '" and all its records?')) return;
    parent.ajaxaction({ action: 'DELETETABLE', datasettable: name }, LoadDetailProperties);
}
// Summary panel: the summary table's properties; a table's name sets its query.
function LoadProperties(id) {
    var table = parent.$find('editor1').get_document().getElementById(id);
    parent.DatasetElement = parent.DatasetTable = table;
    document.getElementById('prop_sqlquery').value = table.getAttribute('sqlquery') || '';
    document.getElementById('prop_lstOpenPage').value = table.getAttribute('openpage') || ' ';
    document.getElementById('prop_chkAllowAdd').checked = /^true$/i.test(table.getAttribute('allowadd') || '');
    document.getElementById('prop_chkAllowDelete').checked = /^true$/i.test(table.getAttribute('allowdelete') || '');
}
function SetSQLQuery(id, table) {
    document.getElementById('prop_sqlquery').value = 'select * from [' + table + ']';
    SetDatasetProperty('sqlquery', 'select * from [' + table + ']');
}
