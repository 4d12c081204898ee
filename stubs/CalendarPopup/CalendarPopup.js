/* Stand-in for the third-party CalendarPopup date picker script that dataset forms load (../_engine/CalendarPopup.js),
   with the calls _Dataset.InsertDateButtons writes: new CalendarPopup(divId), getCalendarStyles() and
   select(input, anchorName, format), which shows a date box in the div below the anchor and writes the chosen date
   into the input in the given .NET short date format (y, M and d parts). */
function CalendarPopup(divId) {
    this.divId = divId;
}
CalendarPopup.prototype.select = function (input, anchorName, format) {
    var div = document.getElementById(this.divId), at = document.getElementById(anchorName).getBoundingClientRect();
    div.innerHTML = '<input type="date">';
    div.style.left = (at.left + window.scrollX) + 'px';
    div.style.top = (at.bottom + window.scrollY) + 'px';
    div.style.visibility = 'visible';
    var box = div.firstChild;
    // Each change is written (a typed year changes the date at each digit); the box closes on Enter, when it is left,
    // or on a change that no key in the box made (a day chosen in the calendar).
    var keyed = false, key = function () { keyed = true; setTimeout(function () { keyed = false; }); };
    box.onchange = function () {
        var p = box.value.split('-'), parts = { y: p[0], M: p[1], d: p[2] };
        if (box.value) input.value = format.replace(/y+|M+|d+/g, function (f) { return f.length > 1 ? parts[f[0]] : String(+parts[f[0]]); });
        if (!keyed) box.onblur();
    };
    box.onkeypress = key;
    box.onkeydown = function (e) { key(); if (e.key === 'Enter') { e.preventDefault(); box.blur(); } };
    box.onblur = function () { div.style.visibility = 'hidden'; };
    box.focus();
};
function getCalendarStyles() {
    return '';
}
