// Client functions shared by the engine's pages and the project pages.

// Opens url in a new browser window of the given size.
function openNewWindow(url, width, height) {
    return window.open(url, "_blank", "width=" + width + ",height=" + height + ",resizable=yes,scrollbars=yes");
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
