// Client side of HyperSplitter: dragging a split bar resizes the pane before it.
function HyperSplitStart(bar, e) {
    e = e || window.event;
    var pane = bar.previousElementSibling, parent = bar.parentNode;
    if (!pane) return true;
    var column = window.getComputedStyle && getComputedStyle(parent).flexDirection == 'column';
    var start = column ? e.clientY : e.clientX;
    var size = column ? pane.offsetHeight : pane.offsetWidth;
    var move = function (ev) {
        ev = ev || window.event;
        var s = Math.max(0, size + (column ? ev.clientY : ev.clientX) - start) + 'px';
        if (column) pane.style.height = s; else pane.style.width = s;
        pane.style.flex = '0 0 ' + s;
        return false;
    };
    var up = function () {
        document.removeEventListener('mousemove', move, false);
        document.removeEventListener('mouseup', up, false);
    };
    document.addEventListener('mousemove', move, false);
    document.addEventListener('mouseup', up, false);
    return false;
}
