// Search of the static help (_search.htm): lists the pages of searchIndex.js (profiles, one
// "page name|page text||file" entry a page) that hold the words of ?search=, by ?condition=
// (any, all or phrase; else the project's default condition).
function SearchPages(text, condition) {
    var words = condition == 'phrase' ? [text.trim()] : text.trim().split(/\s+/);
    words = words.map(function (w) { return w.toLowerCase(); });
    var found = [];
    profiles.forEach(function (entry) {
        var parts = entry.split('|'), page = { name: parts[0], text: parts[1], file: parts[parts.length - 1] };
        var haystack = (page.name + ' ' + page.text).toLowerCase();
        var has = function (w) { return haystack.indexOf(w) >= 0; };
        if (condition == 'any' ? words.some(has) : words.every(has)) found.push(page);
    });
    return found;
}

function RunSearch() {
    var params = {};
    location.search.substring(1).split('&').forEach(function (pair) {
        var kv = pair.split('=');
        if (kv[0]) params[kv[0]] = decodeURIComponent((kv[1] || '').replace(/\+/g, ' '));
    });
    var condition = params.condition || defaultCondition;
    if (['any', 'all', 'phrase'].indexOf(condition) < 0) condition = 'all';
    document.getElementById('lstSearchCondition').value = condition;
    var text = params.search || '';
    document.getElementById('txtSearchWords').value = text;
    if (!text.trim()) return;
    var html = '';
    SearchPages(text, condition).forEach(function (page) {
        var href = /:\/\//.test(page.file) ? page.file : page.file + '?search=' + encodeURIComponent(text);
        html += '<div class="searchresult"><a href="' + href + '">' + page.name + '</a></div>';
    });
    document.getElementById('divSearchResults').innerHTML = html || 'No pages found.';
}
