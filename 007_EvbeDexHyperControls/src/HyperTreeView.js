// Client side of HyperTreeView. The tree's options name global functions that are called with
// the node's list element.
function HyperTreeRoot(el) {
    while (el && el.tagName != 'DIV') el = el.parentNode;
    return el;
}

function HyperTreeCall(li, option) {
    var root = HyperTreeRoot(li), name = root ? root.getAttribute(option) : null;
    if (!name || !window[name]) return false;
    window[name](li);
    return true;
}

function HyperTreeToggle(li) {
    if (/(^| )leaf( |$)/.test(li.className)) return;
    var open = /(^| )expanded( |$)/.test(li.className);
    li.className = li.className.replace(open ? 'expanded' : 'collapsed', open ? 'collapsed' : 'expanded');
    if (!open && li.getAttribute('data-ondemand')) {
        li.removeAttribute('data-ondemand');
        HyperTreeCall(li, 'data-loadondemand');
    }
}

function HyperTreeClick(li, e) {
    var cmd = li.getAttribute('ClientSideCommand');
    if (cmd) { eval(cmd); return false; }
    if (HyperTreeCall(li, 'data-clicked')) return false;
    var a = li.getElementsByTagName('a')[0];
    if (a.getAttribute('href') == '#') { HyperTreeToggle(li); return false; }
    if (li.getAttribute('data-loading')) li.className += ' loading';
    return true;
}
