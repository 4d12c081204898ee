// Client functions of a static help page (FRAMES: each page in the page frame; FLAT: each page).

// Marks the words that the search found (the page was opened as <page>.htm?search=<words>).
function HighlightSearchText() {
    var m = /[?&]search=([^&]*)/.exec(location.search);
    if (!m) return;
    var words = decodeURIComponent(m[1].replace(/\+/g, ' ')).split(/\s+/).filter(function (w) { return w; });
    if (!words.length) return;
    var re = new RegExp('(' + words.map(function (w) { return w.replace(/[.*+?^${}()|[\]\\]/g, '\\$&'); }).join('|') + ')', 'gi');
    var walker = document.createTreeWalker(document.body, NodeFilter.SHOW_TEXT, null, false), nodes = [];
    while (walker.nextNode()) if (re.test(walker.currentNode.nodeValue)) nodes.push(walker.currentNode);
    nodes.forEach(function (node) {
        var span = document.createElement('span');
        span.innerHTML = node.nodeValue.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(re, '<span class="searchhighlight" style="background-color:yellow">$1</span>');
        node.parentNode.replaceChild(span, node);
    });
}

// FRAMES: shows the page's name in the frame and highlights its node (number n) in the contents.
function HighlightPage(n, label) {
    try {
        var name = parent.document.getElementById('VarPageName');
        if (name) name.innerHTML = label;
        var tree = parent.frames['fra_contents'];
        var node = tree && tree.findObj ? tree.findObj(n) : null;
        if (node) {
            node.forceOpeningOfAncestorFolders();
            tree.highlightObjLink(node);
        }
    } catch (e) {
        // opened from disk, where the browser keeps frames apart
    }
}
