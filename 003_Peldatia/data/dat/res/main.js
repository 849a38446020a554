// Inlined into the dictionary and reference pages (at //_extra_javascript).
function showSection(id) {
    var el = document.getElementById(id);
    if (el) { el.scrollIntoView(true); }
}
function toggleSection(id) {
    var el = document.getElementById(id);
    if (el) { el.style.display = (el.style.display == "none") ? "" : "none"; }
}
