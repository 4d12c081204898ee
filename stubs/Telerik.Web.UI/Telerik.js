/* Client script of the Telerik.Web.UI stand-in: Ajax panels, dialogs (radopen, GetRadWindow), grid selection, the editable tree, the editor ($find(id).pasteHtml) and upload. */
var Telerik = window.Telerik || {};
(function (T) {
    var found = {}, configs = {}, open = {}, zIndex = 3000;
    T.Web = { UI: { RadTreeNode: Node } };
    if (!window.$find) window.$find = function (id) { return found[id] || null; };

    function fire(handler, sender, args) {
        var f = typeof handler === 'function' ? handler : window[handler];
        if (f) f(sender, args);
    }

    // Event arguments in Telerik's style: get_<name>() for each value, set_cancel/get_cancel.
    function Args(values) {
        var a = { _cancel: false, set_cancel: function (v) { a._cancel = v; }, get_cancel: function () { return a._cancel; } };
        Object.keys(values).forEach(function (k) { a['get_' + k] = function () { return values[k]; }; });
        return a;
    }

    function el(tag, css, parent) {
        var e = document.createElement(tag);
        if (css) e.style.cssText = css;
        if (parent) parent.appendChild(e);
        return e;
    }

    // Ajax panels: a postback raised inside a RadAjaxPanel is posted in the background. From the response, the panel
    // takes its new HTML and runs its scripts, the page takes its state fields (view state, event validation), then the
    // startup scripts that the postback registered (those after __EVENTVALIDATION) run; the rest of the page stays.
    // $find(panel id).add_responseEnd(handler) runs handler after each update.
    function panelOf(e) { return e && e.closest ? e.closest('[data-ajaxpanel]') : null; }

    function ajaxPost(form, data, panel) {
        fetch(form.action, { method: 'POST', body: new URLSearchParams(data), credentials: 'same-origin' }).then(function (r) { return r.text(); }).then(function (text) {
            var doc = new DOMParser().parseFromString(text, 'text/html'), part = doc.getElementById(panel.id), last = doc.getElementById('__EVENTVALIDATION');
            if (!part) { document.open(); document.write(text); document.close(); return; } // an error page, as a whole postback shows it
            panel.innerHTML = part.innerHTML;
            [].forEach.call(doc.querySelectorAll('input[type=hidden][name^="__"]'), function (f) {
                var mine = form.elements[f.name] || el('input', '', form);
                mine.type = 'hidden';
                mine.name = f.name;
                mine.value = f.value;
            });
            [].forEach.call(doc.querySelectorAll('script'), function (s) {
                if (part.contains(s) || last && last.compareDocumentPosition(s) & window.Node.DOCUMENT_POSITION_FOLLOWING) (0, eval)(s.text);
            });
            found[panel.id]._ends.slice().forEach(function (h) { h(found[panel.id]); });
        });
    }

    document.addEventListener('submit', function (e) {
        var panel = panelOf(e.submitter);
        if (!panel) return;
        e.preventDefault();
        var data = new FormData(e.target);
        data.append(e.submitter.name, e.submitter.value);
        ajaxPost(e.target, data, panel);
    });

    document.addEventListener('DOMContentLoaded', function () {
        [].forEach.call(document.querySelectorAll('[data-ajaxpanel]'), function (panel) {
            var p = found[panel.id] = { _ends: [] };
            p.add_responseEnd = function (h) { p._ends.push(h); };
            p.remove_responseEnd = function (h) { p._ends = p._ends.filter(function (x) { return x !== h; }); };
        });
        var postBack = window.__doPostBack;
        if (postBack) window.__doPostBack = function (target, argument) {
            var panel = panelOf(document.getElementById(target.replace(/\$/g, '_'))), form = window.theForm;
            if (!panel) return postBack(target, argument);
            form.__EVENTTARGET.value = target;
            form.__EVENTARGUMENT.value = argument;
            ajaxPost(form, new FormData(form), panel);
        };
    });

    // Windows: an iframe in a fixed box; the page inside reaches it as window.frameElement.radWindow.
    T.windows = function (list) {
        list.forEach(function (c) {
            if (c.name) configs[c.name] = c;
            if (c.show) window.addEventListener('load', function () { openWindow(c, c.url); });
        });
    };

    window.radopen = function (url, name) {
        return openWindow(configs[name] || { name: name || '', width: 400, height: 300, close: true }, url || (configs[name] || {}).url);
    };

    // The dialog that holds this page, when radopen opened it.
    window.GetRadWindow = window.getRadWindow = function () {
        return window.radWindow || (window.frameElement && window.frameElement.radWindow) || null;
    };

    function openWindow(c, url) {
        if (c.name && open[c.name] && open[c.name].isVisible()) { open[c.name].setUrl(url); return open[c.name]; }
        var overlay = c.modal ? el('div', 'position:fixed;left:0;top:0;right:0;bottom:0;background:rgba(0,0,0,.3);z-index:' + (++zIndex), document.body) : null;
        var box = el('div', 'position:fixed;left:50%;top:50%;display:flex;flex-direction:column;background:#fff;border:1px solid #888;box-shadow:0 2px 10px #666;' +
            'width:' + c.width + 'px;height:' + c.height + 'px;margin-left:-' + c.width / 2 + 'px;margin-top:-' + c.height / 2 + 'px;z-index:' + (++zIndex), document.body);
        box.className = 'RadWindow';
        var bar = el('div', 'padding:4px 6px;background:#eee;font:bold 12px sans-serif', box);
        var title = el('span', '', bar);
        title.textContent = c.title || '';
        var frame = el('iframe', 'flex:1;width:100%;border:0', box);
        frame.name = c.name;
        var handlers = c.onClose ? [c.onClose] : [];
        var wnd = {
            BrowserWindow: window,
            close: function (arg) {
                if (!box.parentNode) return;
                box.parentNode.removeChild(box);
                if (overlay) overlay.parentNode.removeChild(overlay);
                var a = Args({ argument: arg });
                handlers.forEach(function (h) { fire(h, wnd, a); });
            },
            add_close: function (h) { handlers.push(h); },
            remove_close: function (h) { handlers = handlers.filter(function (x) { return x !== h; }); },
            setUrl: function (u) { frame.src = u; },
            setSize: function (w, h) {
                box.style.width = w + 'px';
                box.style.height = h + 'px';
                box.style.marginLeft = -w / 2 + 'px';
                box.style.marginTop = -h / 2 + 'px';
            },
            get_contentFrame: function () { return frame; },
            get_name: function () { return c.name; },
            isVisible: function () { return !!box.parentNode; }
        };
        if (c.close) {
            var x = el('a', 'float:right;text-decoration:none;color:#333', bar);
            x.href = '#';
            x.textContent = '\u00d7';
            x.onclick = function () { wnd.close(); return false; };
        }
        frame.radWindow = wnd;
        frame.onload = function () { try { if (!c.title) title.textContent = frame.contentWindow.document.title; } catch (e) { } };
        frame.src = url;
        if (c.name) open[c.name] = wnd;
        return wnd;
    }

    // Grid: a click selects a row; the hidden field <id>_sel holds the selected row indexes.
    T.grid = function (id, multi, columns) {
        var grid = document.getElementById(id), field = document.getElementById(id + '_sel');
        var rows = [].slice.call(grid.querySelectorAll('tbody tr'));
        function selected() { return rows.filter(function (r) { return r.classList.contains('rgSelectedRow'); }); }
        rows.forEach(function (r) {
            r.addEventListener('click', function (e) {
                var add = multi && (e.ctrlKey || e.metaKey);
                if (!add) rows.forEach(function (o) { if (o !== r) o.classList.remove('rgSelectedRow'); });
                r.classList.toggle('rgSelectedRow', add ? undefined : true);
                field.value = selected().map(function (o) { return o.getAttribute('data-index'); }).join(',');
            });
        });
        function item(r) {
            return {
                get_element: function () { return r; },
                get_itemIndex: function () { return +r.getAttribute('data-index'); },
                get_cell: function (name) { return r.cells[columns.indexOf(name)]; }
            };
        }
        found[id] = {
            get_element: function () { return grid; },
            get_masterTableView: function () {
                return {
                    get_selectedItems: function () { return selected().map(item); },
                    get_dataItems: function () { return rows.map(item); }
                };
            }
        };
    };

    // Tree: nodes come from the XML in the hidden field <id>_xml; every change is written back there before any postback.
    function Node() { this._a = { Text: '', Value: '' }; this._nodes = []; this._parent = null; }
    function flag(n, name) { return /^true$/i.test(n._a[name] || ''); }
    function setFlag(n, name, on) { if (on) n._a[name] = 'True'; else delete n._a[name]; }

    Node.prototype = {
        get_text: function () { return this._a.Text; },
        set_text: function (v) { this._a.Text = v; this._changed(); },
        get_value: function () { return this._a.Value; },
        set_value: function (v) { this._a.Value = v; this._changed(); },
        get_imageUrl: function () { return this._a.ImageUrl || ''; },
        set_imageUrl: function (v) { this._a.ImageUrl = v; this._changed(); },
        get_cssClass: function () { return this._a.CssClass || ''; },
        set_cssClass: function (v) { this._a.CssClass = v; this._changed(); },
        get_navigateUrl: function () { return this._a.NavigateUrl || ''; },
        get_visible: function () { return !/^false$/i.test(this._a.Visible || ''); },
        set_visible: function (v) { if (v) delete this._a.Visible; else this._a.Visible = 'False'; this._changed(); },
        get_attributes: function () {
            var n = this;
            return {
                getAttribute: function (k) { return n._a[k]; },
                setAttribute: function (k, v) { n._a[k] = String(v); n._changed(); },
                removeAttribute: function (k) { delete n._a[k]; n._changed(); }
            };
        },
        get_parent: function () { return this._parent; },
        get_treeView: function () { var p = this._parent; while (p && p._parent) p = p._parent; return p && p._o ? p : null; },
        get_nodes: function () { return new Nodes(this); },
        get_level: function () { return this._parent && this._parent._parent ? this._parent.get_level() + 1 : 0; },
        get_index: function () { return this._parent ? this._parent._nodes.indexOf(this) : -1; },
        get_element: function () { return this._li; },
        get_textElement: function () { return this._text; },
        get_selected: function () { return flag(this, 'Selected'); },
        set_selected: function (v) {
            var t = this.get_treeView();
            if (v && t && !t._o.multi) t.unselectAllNodes();
            setFlag(this, 'Selected', v);
            if (t) t._changed(false);
        },
        select: function () { this.set_selected(true); },
        unselect: function () { this.set_selected(false); },
        get_expanded: function () { return flag(this, 'Expanded'); },
        set_expanded: function (v) { setFlag(this, 'Expanded', v); this._changed(); },
        expand: function () { this.set_expanded(true); },
        collapse: function () { this.set_expanded(false); },
        toggle: function () { this.set_expanded(!this.get_expanded()); },
        isAncestorOf: function (n) { for (var p = n._parent; p; p = p._parent) if (p === this) return true; return false; },
        startEdit: function () {
            var n = this, t = n.get_treeView(), box = el('input', 'font:inherit'), done = false;
            box.value = n.get_text();
            function finish(keep) {
                if (done) return;
                done = true;
                var a = Args({ node: n, newText: box.value });
                if (keep) fire(t._o.editing, t, a);
                if (keep && !a._cancel) n.set_text(box.value); else t._changed(false);
            }
            box.onblur = function () { finish(true); };
            box.onkeydown = function (e) { if (e.key === 'Enter' || e.key === 'Escape') { e.preventDefault(); finish(e.key === 'Enter'); } };
            n._text.parentNode.replaceChild(box, n._text);
            box.focus();
            box.select();
        },
        _changed: function () { var t = this.get_treeView(); if (t) t._changed(true); }
    };

    // A node's (or the tree's) child nodes, as get_nodes() returns them.
    function Nodes(owner) { this._owner = owner; }
    Nodes.prototype = {
        get_count: function () { return this._owner._nodes.length; },
        getNode: function (i) { return this._owner._nodes[i]; },
        toArray: function () { return this._owner._nodes.slice(); },
        add: function (n) { this.insert(this._owner._nodes.length, n); },
        insert: function (i, n) {
            if (n._parent) n._parent.get_nodes().remove(n, true);
            n._parent = this._owner;
            this._owner._nodes.splice(i, 0, n);
            this._owner._changed();
        },
        remove: function (n, quiet) {
            var i = this._owner._nodes.indexOf(n);
            if (i < 0) return;
            this._owner._nodes.splice(i, 1);
            n._parent = null;
            if (!quiet) this._owner._changed();
        },
        removeAt: function (i) { this.remove(this._owner._nodes[i]); },
        clear: function () { this._owner._nodes = []; this._owner._changed(); }
    };

    function esc(s) { return String(s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;'); }

    function toXml(nodes) {
        return nodes.map(function (n) {
            var attrs = Object.keys(n._a).map(function (k) { return ' ' + k + '="' + esc(n._a[k]) + '"'; }).join('');
            return '<Node' + attrs + (n._nodes.length ? '>' + toXml(n._nodes) + '</Node>' : ' />');
        }).join('');
    }

    function fromXml(parent, element) {
        [].forEach.call(element.children, function (e) {
            var n = new Node();
            n._a = {};
            [].forEach.call(e.attributes, function (a) { n._a[a.name] = a.value; });
            n._parent = parent;
            parent._nodes.push(n);
            fromXml(n, e);
        });
    }

    function indexOf(n) { var path = []; for (; n._parent; n = n._parent) path.unshift(n.get_index()); return path.join(':'); }

    T.tree = function (id, o) {
        var root = document.getElementById(id), field = document.getElementById(id + '_xml'), menu = null, dragged = null;
        var t = {
            _o: o, _nodes: [], _parent: null,
            get_id: function () { return id; },
            get_element: function () { return root; },
            get_nodes: function () { return new Nodes(t); },
            get_allNodes: function () {
                var all = [];
                (function walk(list) { list.forEach(function (n) { all.push(n); walk(n._nodes); }); })(t._nodes);
                return all;
            },
            findNodeByValue: function (v) { return t.get_allNodes().filter(function (n) { return n.get_value() === v; })[0] || null; },
            findNodeByText: function (v) { return t.get_allNodes().filter(function (n) { return n.get_text() === v; })[0] || null; },
            get_selectedNodes: function () { return t.get_allNodes().filter(function (n) { return n.get_selected(); }); },
            get_selectedNode: function () { return t.get_selectedNodes()[0] || null; },
            unselectAllNodes: function () { t.get_allNodes().forEach(function (n) { setFlag(n, 'Selected', false); }); t._changed(false); },
            trackChanges: function () { },
            commitChanges: function () { save(); },
            _changed: function (redraw) { if (redraw === false) marks(); else draw(); save(); }
        };

        function save() { field.value = encodeURIComponent('<Tree>' + toXml(t._nodes) + '</Tree>'); }

        function marks() {
            t.get_allNodes().forEach(function (n) {
                if (!n._text) return;
                n._text.className = 'rtIn' + (n._a.CssClass ? ' ' + n._a.CssClass : '') + (n.get_selected() ? ' rtSelected' : '');
                n._text.style.background = n.get_selected() ? '#cde' : '';
            });
        }

        function draw() {
            var old = root.querySelector('ul');
            if (old) root.removeChild(old);
            root.appendChild(drawList(t._nodes));
            marks();
        }

        function drawList(nodes) {
            var ul = el('ul', 'list-style:none;margin:0;padding-left:1.2em');
            ul.className = 'rtUL';
            nodes.forEach(function (n) { ul.appendChild(drawNode(n)); });
            return ul;
        }

        function drawNode(n) {
            var li = el('li'), row = el('div', 'white-space:nowrap', li), expanded = n.get_expanded(), kids = n._nodes.length > 0;
            li.className = 'rtLI';
            if (!n.get_visible()) li.style.display = 'none';
            var toggle = el('span', 'display:inline-block;width:1em;cursor:pointer', row);
            toggle.className = kids ? (expanded ? 'rtMinus' : 'rtPlus') : 'rtSp';
            toggle.textContent = kids ? (expanded ? '\u2212' : '+') : '';
            toggle.onclick = function () { n.toggle(); };
            var image = expanded && n._a.ExpandedImageUrl ? n._a.ExpandedImageUrl : n._a.ImageUrl;
            if (image) el('img', 'vertical-align:middle;margin-right:3px', row).src = image;
            var text = el(n._a.NavigateUrl ? 'a' : 'span', 'cursor:pointer', row);
            if (n._a.NavigateUrl) { text.href = n._a.NavigateUrl; if (n._a.Target) text.target = n._a.Target; }
            text.innerHTML = n.get_text(); // node text may hold markup, such as a link
            text.onclick = function (e) {
                var a = Args({ node: n, domEvent: e });
                fire(o.clicking, t, a);
                if (a._cancel) { e.preventDefault(); return; }
                if (o.multi && (e.ctrlKey || e.metaKey)) n.set_selected(!n.get_selected()); else n.select();
            };
            if (o.edit) text.ondblclick = function () { n.startEdit(); };
            if (o.menu.length) row.oncontextmenu = function (e) { e.preventDefault(); n.select(); showMenu(n, e); };
            if (o.drag) {
                row.draggable = true;
                row.ondragstart = function (e) { dragged = n; e.dataTransfer.setData('text', n.get_value()); };
                row.ondragover = function (e) { if (dragged) e.preventDefault(); };
                row.ondrop = function (e) {
                    e.preventDefault();
                    var source = dragged, r = row.getBoundingClientRect(), y = e.clientY - r.top;
                    dragged = null;
                    if (!source || source === n || source.isAncestorOf(n)) return;
                    var position = !o.between ? 'over' : y < r.height / 4 ? 'above' : y > r.height * 3 / 4 ? 'below' : 'over';
                    var a = Args({ sourceNode: source, sourceNodes: source.get_selected() ? t.get_selectedNodes() : [source], destNode: n, dropPosition: position, htmlElement: text });
                    fire(o.dropping, t, a);
                    if (!a._cancel) __doPostBack(o.uid, 'drop|' + indexOf(source) + '|' + indexOf(n) + '|' + position);
                };
            }
            n._li = li;
            n._text = text;
            if (kids && expanded) li.appendChild(drawList(n._nodes));
            return li;
        }

        function showMenu(n, e) {
            hideMenu();
            menu = el('div', 'position:absolute;background:#fff;border:1px solid #888;box-shadow:0 2px 6px #888;z-index:' + (++zIndex) + ';left:' + e.pageX + 'px;top:' + e.pageY + 'px', document.body);
            menu.className = 'RadMenu';
            o.menu.forEach(function (m) {
                var entry = el('div', 'padding:3px 12px;cursor:pointer;white-space:nowrap', menu);
                if (m.ImageUrl) el('img', 'vertical-align:middle;margin-right:4px', entry).src = m.ImageUrl;
                entry.appendChild(document.createTextNode(m.Text));
                entry.onclick = function (ev) {
                    var item = { get_text: function () { return m.Text; }, get_value: function () { return m.Value; }, get_menu: function () { return { hide: hideMenu }; } };
                    hideMenu();
                    fire(o.menuClicking, t, Args({ menuItem: item, node: n, domEvent: ev }));
                };
            });
        }

        function hideMenu() { if (menu && menu.parentNode) menu.parentNode.removeChild(menu); menu = null; }
        document.addEventListener('click', hideMenu);

        var xml = new DOMParser().parseFromString(decodeURIComponent(field.value.replace(/\+/g, ' ')), 'text/xml');
        fromXml(t, xml.documentElement);
        draw();
        found[id] = t;
    };

    // Editor: an editable frame, and a source view when HTML mode is allowed; the hidden field <id>_value always holds the HTML.
    T.editor = function (id, htmlMode) {
        var box = document.getElementById(id), field = document.getElementById(id + '_value'), source = document.getElementById(id + '_html');
        var frame = el('iframe', 'width:100%;height:' + (box.style.height ? '100%' : '400px') + ';border:1px solid #ccc'), doc = null, inHtml = false;
        box.insertBefore(frame, source);
        function sync() { field.value = encodeURIComponent(ed.get_html()); }
        var ed = {
            get_html: function () { return inHtml || !doc ? source.value : doc.body.innerHTML; },
            set_html: function (h) { source.value = h; if (doc) doc.body.innerHTML = h; sync(); },
            pasteHtml: function (h) {
                if (inHtml || !doc) {
                    var at = source.selectionStart || source.value.length;
                    source.value = source.value.slice(0, at) + h + source.value.slice(source.selectionEnd || at);
                } else {
                    // The HTML goes in whole at the selection (or at the end), and the caret after it.
                    frame.contentWindow.focus();
                    var sel = doc.getSelection(), range = sel.rangeCount ? sel.getRangeAt(0) : doc.createRange();
                    if (!sel.rangeCount) range.setStart(doc.body, doc.body.childNodes.length);
                    var part = range.createContextualFragment(h), last = part.lastChild;
                    range.deleteContents();
                    range.insertNode(part);
                    if (last) { range.setStartAfter(last); range.collapse(true); sel.removeAllRanges(); sel.addRange(range); }
                }
                sync();
            },
            get_document: function () { return doc; },
            setMode: function (html) {
                if (html === inHtml) return;
                if (doc && html) source.value = doc.body.innerHTML; else if (doc) doc.body.innerHTML = source.value;
                inHtml = html;
                source.style.display = html ? '' : 'none';
                frame.style.display = html ? 'none' : '';
            }
        };
        frame.onload = function () {
            doc = frame.contentDocument;
            doc.body.contentEditable = 'true';
            doc.body.innerHTML = source.value;
            doc.body.addEventListener('input', sync);
        };
        frame.srcdoc = '<!DOCTYPE html><html><head></head><body></body></html>';
        source.addEventListener('input', sync);
        if (htmlMode) {
            var bar = el('div', 'padding:2px');
            box.insertBefore(bar, box.firstChild);
            [['Design', false], ['HTML', true]].forEach(function (m) {
                var b = el('a', 'margin-right:8px;cursor:pointer', bar);
                b.textContent = m[0];
                b.onclick = function () { ed.setMode(m[1]); };
            });
        }
        found[id] = ed;
    };

    // Editor tools: a button for each tool of the editor's <Tools>; a click runs Telerik.Web.UI.Editor.CommandList[name](name, editor, args).
    // With OnClientPasteHtml, a paste of HTML or of an image (as <img src="data:...">) into the frame goes through that handler
    // (args.get_value/set_value/set_cancel) before it is inserted.
    T.Web.UI.Editor = { CommandList: {} };
    T.editorTools = function (id, tools, onPaste) {
        var ed = found[id], box = document.getElementById(id), frame = box.querySelector('iframe'), bar = el('div', 'padding:2px');
        box.insertBefore(bar, frame);
        tools.forEach(function (t) {
            var b = el('button', 'margin-right:4px', bar);
            b.type = 'button';
            b.textContent = t.Text || t.Name;
            b.onclick = function () { var c = T.Web.UI.Editor.CommandList[t.Name]; if (c) c(t.Name, ed, Args({})); };
        });
        if (onPaste) frame.addEventListener('load', function () {
            frame.contentDocument.addEventListener('paste', function (e) {
                var data = e.clipboardData, html = data.getData('text/html');
                var image = [].filter.call(data.files || [], function (f) { return /^image\//.test(f.type); })[0];
                if (!html && !image) return;
                e.preventDefault();
                function paste(h) {
                    var a = Args({ commandName: 'Paste' });
                    a.get_value = function () { return h; };
                    a.set_value = function (v) { h = v; };
                    fire(onPaste, ed, a);
                    if (!a._cancel) ed.pasteHtml(h);
                }
                if (html) return paste(html);
                var reader = new FileReader();
                reader.onload = function () { paste('<img src="' + reader.result + '" />'); };
                reader.readAsDataURL(image);
            });
        });
    };

    // Upload: the page's OnClientFileUploaded handler runs as soon as a file is chosen (it then posts the form).
    T.uploaded = function (input, handler) {
        fire(handler, { get_id: function () { return input.id; } }, Args({ fileName: input.value.replace(/^.*[\\\/]/, '') }));
    };
})(Telerik);
