// Client functions of the static help's frame: default.htm (FRAMES) and every page of the FLAT format.

// FRAMES: the page and contents frames take the height left in the window.
function window_resize() {
    ['basefrm', 'fra_contents'].forEach(function (id) {
        var el = document.getElementById(id);
        if (el) el.style.height = Math.max(200, window.innerHeight - el.getBoundingClientRect().top - 40) + 'px';
    });
}

// FRAMES: default.htm?page=<file> opens that page in the page frame.
function loadStartupPage() {
    var m = /[?&]page=([^&]+)/.exec(location.search), frame = document.getElementById('basefrm');
    if (m && frame) frame.src = decodeURIComponent(m[1]);
}

// Opens a page (the home link, a top menu item): in the page frame (FRAMES) or the window (FLAT).
function loadpage(id, url) {
    url = url || id + '.htm';
    var frame = document.getElementById('basefrm');
    if (frame) frame.src = url; else location.href = url;
}

// Marks the top menu item of the page's top-level node.
function MenuItemSelected(id) {
    var el = document.getElementById('tdmenu_' + id);
    if (el) el.className += ' menu_selected';
}

// Dragged windows: the static help has none.
function startMoving(e) {
}
function stopMoving() {
}

// The contents area shows one panel: 0 contents, 1 index, 2 search. In FRAMES the contents frame
// loads the panel's page; in FLAT the panels are in the page.
function ShowContentsPanel(n) {
    var frame = document.getElementById('fra_contents');
    if (frame) frame.src = ['contents.htm', '_keywordindex.htm', '_searchTab.htm'][n];
    var shown = [frame ? [] : ['div_javascript_contents', 'div_javascript_index', 'divStaticSearchTab'],
        ['tdcontentslabel', 'tdindexlabel', 'tdsearchtablabel'], ['tab_contents_down', 'tab_index_down', 'tab_search_down']];
    shown.forEach(function (ids) {
        ids.forEach(function (id, i) { var el = document.getElementById(id); if (el) el.style.display = i == n ? '' : 'none'; });
    });
    ['tab_contents_up', 'tab_index_up', 'tab_search_up'].forEach(function (id, i) {
        var el = document.getElementById(id); if (el) el.style.display = i == n ? 'none' : '';
    });
    var close = document.getElementById('tdCloseContentsWindow');
    if (close) close.style.display = n ? '' : 'none';
}
function DisplayContents() {
    ShowContentsPanel(0);
}
function DisplayIndex() {
    ShowContentsPanel(1);
}
function DisplaySearchTab() {
    ShowContentsPanel(2);
}

// Search: the results page _search.htm, in the page frame (FRAMES) or the window (FLAT).
function DisplaySearch(text, condition, unused) {
    var url = '_search.htm?search=' + encodeURIComponent(text) + (condition ? '&condition=' + condition : '');
    var frame = document.getElementById('basefrm');
    if (frame) frame.src = url; else location.href = url;
}
function SearchKeyPress(text, e) {
    if (e.keyCode != 13) return true;
    DisplaySearch(text, '', '');
    return false;
}
