// Client side of HyperTabStrip: marks the chosen tab, shows the page view of the same index and
// keeps the index in the hidden field that is posted back.
function HyperTabSelect(stripId, index) {
    var strip = document.getElementById(stripId), i, n, tab = null;
    var links = strip.getElementsByTagName('a');
    for (i = 0; i < links.length; i++) {
        n = links[i];
        if (n.getAttribute('data-index') == null) continue;
        var on = n.getAttribute('data-index') == index;
        n.className = n.className.replace(/(^| )selected( |$)/g, ' ').replace(/^ +| +$/g, '') + (on ? ' selected' : '');
        if (on) tab = n;
    }
    document.getElementById(stripId + '_Selected').value = index;
    var mp = document.getElementById(strip.getAttribute('data-multipage'));
    if (mp) for (i = 0; i < mp.childNodes.length; i++) {
        n = mp.childNodes[i];
        if (n.nodeType == 1 && n.getAttribute('data-index') != null) n.style.display = n.getAttribute('data-index') == index ? '' : 'none';
    }
    var cb = strip.getAttribute('data-tabchanged');
    if (cb && window[cb]) window[cb](tab ? tab.id : null, index);
    return false;
}
