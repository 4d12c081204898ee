// Client functions shared by the engine's pages and the project pages.

// Opens url in a new browser window of the given size.
function openNewWindow(url, width, height) {
    return window.open(url, "_blank", "width=" + width + ",height=" + height + ",resizable=yes,scrollbars=yes");
}
