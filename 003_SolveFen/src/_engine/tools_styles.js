// Client functions of the stylesheet editor (tools_Styles.aspx), opened in a dialog over the project.

// The saved stylesheets are loaded again by the window under the dialog and by its frames.
function RefreshStyles() {
    var reload = function (w) {
        try {
            [].forEach.call(w.document.getElementsByTagName('link'), function (l) {
                if (/stylesheet/i.test(l.rel)) l.href = l.href.split('?')[0] + '?' + new Date().getTime();
            });
        } catch (e) { }
        for (var i = 0; i < w.frames.length; i++) if (w.frames[i] !== window) reload(w.frames[i]);
    };
    reload(window.top);
    if (window.opener && !window.opener.closed) reload(window.opener.top); // opened by EditStyleSheet from the skin-region editor
}

function RefreshAndClose() {
    RefreshStyles();
    var wnd = GetRadWindow();
    if (wnd) wnd.close();
    else if (window.opener) window.close();
}
