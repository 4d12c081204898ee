// Stands in for ua.js, the browser check that the third-party tree script ftiens4.js loads before
// itself. The stand-in tree (ftiens4.js beside it) uses only standard DOM calls, so nothing here is
// called; the file is here because the written pages load it.
