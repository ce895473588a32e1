// Client side of SuperHyperGrid: draws the rows of SuperHyperData, fetches the rows scrolled
// into view from the grid's web service, and keeps the checked uids in the hidden fields that
// are posted back (_Checked, _Visible, and _Range for a shift-click range or "all").

function SuperHyperGrid(id, options, data) {
    var g = this, i;
    g.id = id; g.o = options; g.rows = {}; g.checked = {}; g.total = 0; g.dirty = null; g.active = -1;
    g.body = document.getElementById(id + '_Body');
    g.scroll = document.getElementById(id + '_Scroll');
    g.label = document.getElementById(id + '_Label');
    g.checkedField = document.getElementById(id + '_Checked');
    g.visibleField = document.getElementById(id + '_Visible');
    g.rangeField = document.getElementById(id + '_Range');
    var posted = g.checkedField.value ? g.checkedField.value.split(',') : [];
    for (i = 0; i < posted.length; i++) g.checked[decodeURIComponent(posted[i].replace(/\+/g, ' '))] = true;
    g.Load(data);
    g.scroll.onscroll = function () {
        clearTimeout(g.timer);
        g.timer = setTimeout(function () { g.Scrolled(); }, 200);
    };
    g.body.onclick = function (e) { e = e || window.event; var n = g.RowOf(e); if (n != null) g.Click(n, e); };
    g.body.ondblclick = function (e) { var n = g.RowOf(e || window.event); if (n != null) g.DoubleClick(n); };
    g.scroll.tabIndex = 0;
    g.scroll.onkeydown = function (e) { return g.KeyDown(e || window.event); };
    var all = document.getElementById(id + 'CheckAll');
    if (all) all.onclick = function () { g.CheckAll(this.checked); };
    if (options.visibleRow > 0) g.scroll.scrollTop = options.visibleRow * g.RowHeight();
}

SuperHyperGrid.prototype.AddUrlColumn = function () {};
SuperHyperGrid.prototype.AddIdColumn = function () {};

// A data set with another dirty key means the rows changed on the server: the cached ones go.
SuperHyperGrid.prototype.Load = function (data) {
    if (!data) return;
    if (this.dirty != null && data.dirtyKey != this.dirty) this.rows = {};
    this.dirty = data.dirtyKey;
    this.total = data.totalRows;
    for (var i = 0; i < data.rows.length; i++) this.rows[data.rows[i].rowNumber] = data.rows[i];
    if (data.labelText && this.label) this.label.innerHTML = data.labelText;
    this.Draw();
};

SuperHyperGrid.prototype.Draw = function () {
    if (this.total == 0) return;
    var html = ['<table class="HyperGrid"><tbody>'], cols = 1, i, j, r;
    for (i in this.rows) { cols = Math.max(cols, this.rows[i].columns.length); break; }
    for (i = 0; i < this.total; i++) {
        r = this.rows[i];
        if (!r) { html.push('<tr data-row="' + i + '" class="SHGLoading"><td colspan="' + cols + '">&nbsp;</td></tr>'); continue; }
        html.push('<tr data-row="' + i + '" class="' + this.RowClass(r) + '">');
        for (j = 0; j < r.columns.length; j++) html.push('<td class="' + r.columns[j].c + '">' + r.columns[j].v + '</td>');
        html.push('</tr>');
    }
    html.push('</tbody></table>');
    this.body.innerHTML = html.join('');
    this.Paint();
};

SuperHyperGrid.prototype.RowClass = function (r) {
    return (r.rowNumber % 2 == 1 ? 'alt' : '') + (r.n ? ' newrow' : '') + (r.d ? ' deletedrow' : '') + (this.checked[r.uid] ? ' selected' : '');
};

// Brings the row classes and checkboxes in line with the checked uids.
SuperHyperGrid.prototype.Paint = function () {
    var trs = this.body.getElementsByTagName('tr');
    for (var i = 0; i < trs.length; i++) {
        var r = this.rows[trs[i].getAttribute('data-row')];
        if (!r) continue;
        trs[i].className = this.RowClass(r);
        var inputs = trs[i].getElementsByTagName('input');
        for (var j = 0; j < inputs.length; j++) if (inputs[j].type == 'checkbox') inputs[j].checked = !!this.checked[r.uid];
    }
    var uids = [];
    for (var uid in this.checked) uids.push(encodeURIComponent(uid));
    this.checkedField.value = uids.join(',');
};

SuperHyperGrid.prototype.RowOf = function (e) {
    var t = e.target || e.srcElement;
    while (t && t != this.body && t.tagName != 'TR') t = t.parentNode;
    return t && t.tagName == 'TR' && t.getAttribute('data-row') != null ? parseInt(t.getAttribute('data-row'), 10) : null;
};

SuperHyperGrid.prototype.RowHeight = function () {
    var tr = this.body.getElementsByTagName('tr')[0];
    return tr && tr.offsetHeight > 0 ? tr.offsetHeight : 20;
};

SuperHyperGrid.prototype.Scrolled = function () {
    var h = this.RowHeight(), first = Math.floor(this.scroll.scrollTop / h), last = first + Math.ceil(this.scroll.clientHeight / h);
    this.visibleField.value = first;
    for (var i = first; i <= last && i < this.total; i++)
        if (!this.rows[i]) { this.Fetch(Math.max(0, first - 50), first + 75); return; }
};

// The web service is named by the full path of its script proxy method; "null" when every row
// was bound by the page.
SuperHyperGrid.prototype.Fetch = function (start, end) {
    var fn = window, parts = this.o.ws.split('.'), g = this;
    for (var i = 0; i < parts.length && fn; i++) fn = fn[parts[i]];
    if (typeof fn != 'function') return;
    fn(this.o.key, this.o.sessionKey, start, end, '', '', this.active, function (data) { g.Load(data); });
};

SuperHyperGrid.prototype.Click = function (n, e) {
    var r = this.rows[n], t = e.target || e.srcElement;
    if (!r || t.tagName == 'A') return;
    this.rangeField.value = '';
    if (e.shiftKey && this.active >= 0 && this.rows[this.active]) {
        var a = Math.min(this.active, n), b = Math.max(this.active, n);
        for (var i = a; i <= b; i++) if (this.rows[i]) this.checked[this.rows[i].uid] = true;
        // Rows between that were never loaded are added on the server from the two ends.
        this.rangeField.value = encodeURIComponent(this.rows[a].uid) + ',' + encodeURIComponent(this.rows[b].uid);
    }
    else if (e.ctrlKey || t.tagName == 'INPUT' && t.type == 'checkbox') {
        if (this.checked[r.uid]) delete this.checked[r.uid]; else this.checked[r.uid] = true;
    }
    else {
        this.checked = {};
        this.checked[r.uid] = true;
    }
    this.active = n;
    this.Paint();
    this.Preview();
};

SuperHyperGrid.prototype.Preview = function () {
    if (!this.o.previewCallback) return;
    var count = 0, r = this.rows[this.active];
    for (var uid in this.checked) count++;
    if (count == 1 && r && this.checked[r.uid] && this.o.previewUrl >= 0) this.o.previewCallback(r.urls[this.o.previewUrl]);
    else if (this.o.emptyPreviewUrl) this.o.previewCallback(this.o.emptyPreviewUrl);
};

SuperHyperGrid.prototype.DoubleClick = function (n) {
    var r = this.rows[n];
    var url = r && this.o.doubleClickUrl >= 0 ? r.urls[this.o.doubleClickUrl] : null;
    if (this.o.doubleClickCallback) this.o.doubleClickCallback(url);
    else if (url) window.location.href = url;
};

SuperHyperGrid.prototype.KeyDown = function (e) {
    var k = e.keyCode;
    if ((k == 38 || k == 40) && this.rows[this.active + (k == 38 ? -1 : 1)]) {
        this.Click(this.active + (k == 38 ? -1 : 1), { target: this.body });
        return false;
    }
    if (k == 46 && this.o.deleteKeyCallback) { this.o.deleteKeyCallback(); return false; }
    if (k == 13 && this.active >= 0) { this.DoubleClick(this.active); return false; }
    return true;
};

SuperHyperGrid.prototype.CheckAll = function (on) {
    this.checked = {};
    if (on) for (var i in this.rows) this.checked[this.rows[i].uid] = true;
    this.rangeField.value = on ? 'all' : '';
    this.Paint();
    this.Preview();
};

// The first checked row that is loaded becomes the active row; with none checked and
// autoSelect on, the first visible row is chosen.
SuperHyperGrid.prototype.AutoSelect = function () {
    for (var i in this.rows) if (this.checked[this.rows[i].uid]) { this.active = parseInt(i, 10); break; }
    if (this.active < 0 && this.o.autoSelect && this.rows[this.o.visibleRow]) this.Click(this.o.visibleRow, { target: this.body });
    else this.Preview();
};

SuperHyperGrid.prototype.Focus = function () { this.scroll.focus(); };
