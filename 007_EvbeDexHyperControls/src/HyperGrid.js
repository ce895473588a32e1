// Client side of HyperGrid: row selection, checkboxes, keys and the callbacks the server names.

function HGAddLoadEvent(f) {
    if (document.readyState == 'complete') f();
    else if (window.addEventListener) window.addEventListener('load', f, false);
    else window.attachEvent('onload', f);
}

function HGHasClass(el, name) { return (' ' + el.className + ' ').indexOf(' ' + name + ' ') != -1; }
function HGSetClass(el, name, on) {
    var has = HGHasClass(el, name);
    if (on && !has) el.className = (el.className + ' ' + name).replace(/^ +/, '');
    else if (!on && has) el.className = (' ' + el.className + ' ').replace(' ' + name + ' ', ' ').replace(/^ +| +$/g, '');
}

// HGSortColumn arrows: the move travels in the grid's hidden move field, posted back through
// the target link when there is one.
function HGMoveItem(grid, target, move) {
    document.getElementById(grid + '_HiddenMove').value = move;
    var t = target ? document.getElementById(target) : null;
    if (t && t.href && t.href.indexOf('javascript:') == 0) eval(decodeURIComponent(t.href.substring(11)));
    else if (t) t.click();
    else document.forms[0].submit();
}

function HyperGrid(id, enabled, singleClickUrl, doubleClickUrl, previewUrl, previewCallback, selectedIndex,
        rightClickCallback, doubleClickCallback, deleteKeyCallback, dragDropEnabled, dragDropColumn, dragMultipleText, fastRender) {
    var g = this, i;
    g.id = id;
    g.singleClickUrl = singleClickUrl; g.doubleClickUrl = doubleClickUrl; g.previewUrl = previewUrl;
    g.previewCallback = previewCallback; g.rightClickCallback = rightClickCallback;
    g.doubleClickCallback = doubleClickCallback; g.deleteKeyCallback = deleteKeyCallback;
    g.selected = selectedIndex; g.urls = {}; g.ids = [];
    g.table = document.getElementById(id + '_Table');
    g.hidden = document.getElementById(id + '_HiddenInput');
    g.lsr = document.getElementById(id + '_HiddenLSR');
    g.rows = g.table && g.table.tBodies.length > 0 ? g.table.tBodies[0].rows : [];
    for (i = 0; i < g.rows.length; i++) (function (n) {
        var row = g.rows[n];
        row.onclick = function (e) { g.RowClick(n, e || window.event); };
        row.ondblclick = function () { g.DoubleClick(n); };
        row.oncontextmenu = function (e) { return g.RightClick(n, e || window.event); };
    })(i);
    var all = document.getElementById(id + 'CheckAll');
    if (all) all.onclick = function () { g.CheckAll(this.checked); };
    if (g.table) {
        g.table.tabIndex = 0;
        g.table.onkeydown = function (e) { return g.KeyDown(e || window.event); };
    }
}

HyperGrid.prototype.AddUrlColumn = function (name, urls) { this.urls[name] = urls; };
HyperGrid.prototype.AddIdColumn = function (ids) { this.ids = ids; };
HyperGrid.prototype.Url = function (name, i) { var u = this.urls[name]; return u ? u[i] : null; };

HyperGrid.prototype.CheckBox = function (i) {
    var inputs = this.rows[i].getElementsByTagName('input');
    for (var j = 0; j < inputs.length; j++) if (inputs[j].type == 'checkbox') return inputs[j];
    return null;
};

HyperGrid.prototype.SetChecked = function (i, on) {
    HGSetClass(this.rows[i], 'selected', on);
    var cb = this.CheckBox(i);
    if (cb) cb.checked = on;
};

// A row with a checkbox is posted through the checkbox; a row without one (the column hidden)
// through the hidden input, which carries the single selected row.
HyperGrid.prototype.Select = function (i, keepOthers) {
    if (i < 0 || i >= this.rows.length) return;
    if (!keepOthers) for (var j = 0; j < this.rows.length; j++) if (j != i) this.SetChecked(j, false);
    this.SetChecked(i, true);
    this.selected = i;
    if (this.lsr) this.lsr.value = i;
    if (this.hidden) this.hidden.value = this.CheckBox(i) ? '' : (this.ids[i] || '');
    if (this.previewCallback && this.previewUrl) this.previewCallback(this.Url(this.previewUrl, i));
    if (this.singleClickUrl && this.Url(this.singleClickUrl, i)) window.location.href = this.Url(this.singleClickUrl, i);
};

HyperGrid.prototype.RowClick = function (i, e) {
    var t = e.target || e.srcElement;
    if (t.tagName == 'A' || t.tagName == 'IMG' && t.parentNode.tagName == 'A') return;
    if (t.tagName == 'INPUT' && t.type == 'checkbox') {
        HGSetClass(this.rows[i], 'selected', t.checked);
        this.selected = i;
        if (this.lsr) this.lsr.value = i;
        return;
    }
    if (e.ctrlKey) { this.SetChecked(i, !HGHasClass(this.rows[i], 'selected')); this.selected = i; }
    else this.Select(i, false);
};

HyperGrid.prototype.DoubleClick = function (i) {
    var url = this.Url(this.doubleClickUrl, i);
    if (this.doubleClickCallback) this.doubleClickCallback(url);
    else if (url) window.location.href = url;
};

HyperGrid.prototype.RightClick = function (i, e) {
    if (!this.rightClickCallback) return true;
    if (!HGHasClass(this.rows[i], 'selected')) this.Select(i, false);
    this.rightClickCallback(e, this);
    return false;
};

HyperGrid.prototype.KeyDown = function (e) {
    var k = e.keyCode;
    if (k == 38 || k == 40) { this.Select(this.selected + (k == 38 ? -1 : 1), false); return false; }
    if (k == 46 && this.deleteKeyCallback) { this.deleteKeyCallback(); return false; }
    if (k == 13 && this.selected >= 0) { this.DoubleClick(this.selected); return false; }
    if (k == 32 && this.selected >= 0) { this.SetChecked(this.selected, !HGHasClass(this.rows[this.selected], 'selected')); return false; }
    return true;
};

HyperGrid.prototype.CheckAll = function (on) {
    for (var i = 0; i < this.rows.length; i++) this.SetChecked(i, on);
};

// Rows checked on the server (posted back) keep their selection; otherwise the index the server
// gave is selected.
HyperGrid.prototype.AutoSelect = function () {
    for (var i = 0; i < this.rows.length; i++) {
        var cb = this.CheckBox(i);
        if (cb && cb.checked) {
            HGSetClass(this.rows[i], 'selected', true);
            if (this.selected < 0) this.selected = i;
        }
    }
    if (this.selected >= 0 && this.selected < this.rows.length && !HGHasClass(this.rows[this.selected], 'selected')) this.Select(this.selected, true);
};

HyperGrid.prototype.Focus = function () { if (this.table) this.table.focus(); };
