// Stands in for ftiens4.js, the third-party JavaScript tree script of the static help's contents
// (with ua.js). Only what the written contents_data.js and pages call: gFld, gLnk, insFld, insDoc,
// initializeDocument, findObj, forceOpeningOfAncestorFolders, highlightObjLink; the settings
// (USETEXTLINKS, STARTALLOPEN, HIGHLIGHT, HIGHLIGHT_BG, ICONPATH, GLOBALTARGET) are read as set there.
var indexOfEntries = [];
var lastHighlighted = null;

function TreeNode(text, link, isFolder) {
    this.desc = text;
    this.link = link;
    this.isFolder = isFolder;
    this.children = [];
    this.parentObj = null;
    this.target = GLOBALTARGET;
    this.isOpen = isFolder && typeof STARTALLOPEN != 'undefined' && STARTALLOPEN == 1;
    this.iconSrc = ICONPATH + (isFolder ? 'ftv2folderopen.gif' : 'ftv2doc.gif');
    this.iconSrcClosed = ICONPATH + 'ftv2folderclosed.gif';
    this.id = indexOfEntries.length;
    indexOfEntries.push(this);
}

function frameName(flag) {
    return { R: 'basefrm', B: '_blank', T: '_top', S: '_self' }[flag] || '_self';
}

function gFld(text, link) {
    return new TreeNode(text, link, true);
}

function gLnk(target, text, link) {
    var node = new TreeNode(text, link, false);
    node.target = target;
    return node;
}

function insFld(parent, child) {
    child.parentObj = parent;
    parent.children.push(child);
    return child;
}

var insDoc = insFld;

function findObj(id) {
    return indexOfEntries[id] || null;
}

// Builds the node's line and its children's container; the root shows only its children.
TreeNode.prototype.render = function (container) {
    var node = this;
    if (node.id > 0) {
        var line = document.createElement('div');
        line.className = 'treeline';
        line.style.whiteSpace = 'nowrap';
        line.style.paddingLeft = (node.depth() - 1) * 16 + 'px';
        node.expander = document.createElement('span');
        node.expander.style.cssText = 'display:inline-block;width:12px;cursor:pointer';
        node.expander.onclick = function () { node.setOpen(!node.isOpen); };
        node.icon = document.createElement('img');
        node.icon.style.cssText = 'width:16px;height:16px;vertical-align:middle';
        node.icon.onclick = node.expander.onclick;
        node.anchor = document.createElement(node.link ? 'a' : 'span');
        node.anchor.innerHTML = node.desc;
        if (node.link) {
            node.anchor.href = node.link;
            node.anchor.target = frameName(node.target);
            node.anchor.onclick = function () { highlightObjLink(node); if (node.isFolder) node.setOpen(true); };
        } else if (node.isFolder) {
            node.anchor.onclick = node.expander.onclick;
        }
        line.appendChild(node.expander);
        line.appendChild(node.icon);
        line.appendChild(node.anchor);
        container.appendChild(line);
    }
    node.childBox = document.createElement('div');
    node.children.forEach(function (child) { child.render(node.childBox); });
    container.appendChild(node.childBox);
    node.setOpen(node.isOpen || node.id == 0);
};

TreeNode.prototype.depth = function () {
    return this.parentObj ? this.parentObj.depth() + 1 : 0;
};

TreeNode.prototype.setOpen = function (open) {
    this.isOpen = open;
    if (!this.childBox) return;
    this.childBox.style.display = open ? '' : 'none';
    if (this.icon) this.icon.src = this.isFolder && !open ? this.iconSrcClosed : this.iconSrc;
    if (this.expander) this.expander.innerHTML = this.children.length ? (open ? '&minus;' : '+') : '';
};

TreeNode.prototype.forceOpeningOfAncestorFolders = function () {
    for (var p = this.parentObj; p; p = p.parentObj) p.setOpen(true);
};

function highlightObjLink(node) {
    if (!node || !node.anchor || typeof HIGHLIGHT == 'undefined' || HIGHLIGHT != 1) return;
    if (lastHighlighted) lastHighlighted.anchor.style.backgroundColor = '';
    node.anchor.style.backgroundColor = HIGHLIGHT_BG;
    lastHighlighted = node;
}

// Draws the tree where it is called from (a script inside the page); a second call draws nothing.
function initializeDocument() {
    if (document.getElementById('ftTree')) return;
    document.write('<div id="ftTree" class="ftTree"></div>');
    foldersTree.render(document.getElementById('ftTree'));
}
