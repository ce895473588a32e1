// Core menu script: shows, places and hides subgroups, swaps item classes and images.
var aspnm_open = [];        // shown subgroups: {id, item, parent}
var aspnm_timers = {};      // group id -> pending hide
var aspnm_showTimer = null;
var aspnm_outState = {};    // item id -> its normal look, restored when its subgroup closes

function aspnm_el(id) { return id ? document.getElementById(id) : null; }

function aspnm_find(id) {
  for (var i = 0; i < aspnm_open.length; i++) if (aspnm_open[i].id == id) return aspnm_open[i];
  return null;
}

function aspnm_setCell(id, cls, lid, licon, rid, ricon, iid, img) {
  var e = aspnm_el(id);
  if (e && cls) e.className = cls;
  if ((e = aspnm_el(lid)) && licon) e.src = licon;
  if ((e = aspnm_el(rid)) && ricon) e.src = ricon;
  if ((e = aspnm_el(iid)) && img) e.src = img;
}

function aspnm_updateCell(state, id, cls, lid, licon, rid, ricon, iid, img, xcls, xlicon, xricon, ximg) {
  if (state == 'out') {
    aspnm_outState[id] = [id, cls, lid, licon, rid, ricon, iid, img];
    for (var i = 0; i < aspnm_open.length; i++)
      if (aspnm_open[i].item == id && aspnm_highlightExpanded) {
        aspnm_setCell(id, xcls || cls, lid, xlicon || licon, rid, xricon || ricon, iid, ximg || img);
        return;
      }
  }
  else if (state == 'over') delete aspnm_outState[id];
  aspnm_setCell(id, cls, lid, licon, rid, ricon, iid, img);
}

function aspnm_pageXY(e) {
  var r = e.getBoundingClientRect();
  var sx = window.pageXOffset || document.documentElement.scrollLeft || document.body.scrollLeft;
  var sy = window.pageYOffset || document.documentElement.scrollTop || document.body.scrollTop;
  return { x: r.left + sx, y: r.top + sy, w: r.right - r.left, h: r.bottom - r.top };
}

function aspnm_cancelHide(gid) {
  for (var g = aspnm_find(gid); g; g = aspnm_find(g.parent))
    if (aspnm_timers[g.id]) { clearTimeout(aspnm_timers[g.id]); aspnm_timers[g.id] = null; }
}

function aspnm_hideLater(gid, delay) {
  if (!aspnm_find(gid) || aspnm_timers[gid]) return;
  aspnm_timers[gid] = setTimeout(function () { aspnm_timers[gid] = null; aspnm_hideGroup(gid); }, delay || 0);
}

function aspnm_hideGroup(gid) {
  var g = aspnm_find(gid);
  if (!g) return;
  for (var i = aspnm_open.length - 1; i >= 0; i--)
    if (aspnm_open[i] && aspnm_open[i].parent == gid) aspnm_hideGroup(aspnm_open[i].id);
  for (i = 0; i < aspnm_open.length; i++) if (aspnm_open[i] == g) aspnm_open.splice(i, 1);
  var e = aspnm_el(gid);
  if (e) { e.style.visibility = 'hidden'; e.style.boxShadow = ''; }
  if (aspnm_outState[g.item]) aspnm_setCell.apply(null, aspnm_outState[g.item]);
  aspnm_toggleSelects();
}

function aspnm_hideAllGroups() {
  while (aspnm_open.length > 0) aspnm_hideGroup(aspnm_open[0].id);
}

function aspnm_showGroup(itemId, gid, dir, ox, oy) {
  var item = aspnm_el(itemId), grp = aspnm_el(gid);
  if (!item || !grp) return;
  var p = item.parentNode;
  while (p && !p.id) p = p.parentNode;
  var parent = p ? p.id : null;
  for (var i = aspnm_open.length - 1; i >= 0; i--)
    if (aspnm_open[i] && aspnm_open[i].parent == parent && aspnm_open[i].id != gid) aspnm_hideGroup(aspnm_open[i].id);
  aspnm_cancelHide(gid);
  if (aspnm_find(gid)) return;
  var r = aspnm_pageXY(item), x, y;
  var w = grp.offsetWidth, h = grp.offsetHeight;
  dir = dir || 'rightdown';
  if (dir.indexOf('below') == 0 || dir.indexOf('above') == 0) {
    x = dir.indexOf('right') > 0 ? r.x + r.w - w : r.x;
    y = dir.indexOf('below') == 0 ? r.y + r.h : r.y - h;
  } else {
    x = dir.indexOf('left') == 0 ? r.x - w : r.x + r.w;
    y = dir.indexOf('up') > 0 ? r.y + r.h - h : r.y;
  }
  grp.style.left = (x + (ox || 0)) + 'px';
  grp.style.top = (y + (oy || 0)) + 'px';
  if (aspnm_shadowEnabled) grp.style.boxShadow = aspnm_shadowOffest + 'px ' + aspnm_shadowOffest + 'px 0 ' + aspnm_shadowColor;
  grp.style.visibility = 'visible';
  aspnm_open.push({ id: gid, item: itemId, parent: parent });
  aspnm_toggleSelects();
}

// Select elements under a shown subgroup are hidden while it is open.
function aspnm_toggleSelects() {
  if (!aspnm_hideSelectElems) return;
  var sels = document.getElementsByTagName('select');
  for (var i = 0; i < sels.length; i++) {
    var s = aspnm_pageXY(sels[i]), hide = false;
    for (var j = 0; j < aspnm_open.length; j++) {
      var g = aspnm_pageXY(aspnm_el(aspnm_open[j].id));
      if (s.x < g.x + g.w && g.x < s.x + s.w && s.y < g.y + g.h && g.y < s.y + s.h) hide = true;
    }
    sels[i].style.visibility = hide ? 'hidden' : '';
  }
}

function aspnm_itemMsOver(itemId, gid, dir, ox, oy, delay, effect) {
  if (aspnm_showTimer) clearTimeout(aspnm_showTimer);
  aspnm_cancelHide(gid);
  aspnm_showTimer = setTimeout(function () { aspnm_showTimer = null; aspnm_showGroup(itemId, gid, dir, ox, oy); }, delay || 0);
}

function aspnm_itemMsOut(itemId, groupId, gid, delay, effect) {
  if (aspnm_showTimer) { clearTimeout(aspnm_showTimer); aspnm_showTimer = null; }
  aspnm_hideLater(gid, delay);
}

function aspnm_groupMsOver(gid) {
  aspnm_cancelHide(gid);
}

// Leaving a subgroup closes it and the subgroups above it unless the pointer enters one of them;
// leaving the start group (no parent item) closes every shown subgroup the same way.
function aspnm_groupMsOut(gid, itemId, groupId, delay, effect) {
  if (!itemId) {
    for (var i = 0; i < aspnm_open.length; i++) aspnm_hideLater(aspnm_open[i].id, delay);
    return;
  }
  for (var g = aspnm_find(gid); g; g = aspnm_find(g.parent)) aspnm_hideLater(g.id, delay);
}

// Places an aligned or floating menu at a corner or edge middle of the window.
function aspnm_positionMenu(menu, alignment, ox, oy) {
  if (!menu) return;
  var de = document.documentElement;
  var sx = window.pageXOffset || de.scrollLeft, sy = window.pageYOffset || de.scrollTop;
  var vw = window.innerWidth || de.clientWidth, vh = window.innerHeight || de.clientHeight;
  var w = menu.offsetWidth, h = menu.offsetHeight;
  var x = sx + ox, y = sy + oy;
  if (alignment.indexOf('middle') > 0) x = sx + (vw - w) / 2 + ox;
  if (alignment.indexOf('right') > 0) x = sx + vw - w - ox;
  if (alignment.indexOf('bottom') == 0) y = sy + vh - h - oy;
  menu.style.left = x + 'px';
  menu.style.top = y + 'px';
}

function aspnm_moveSubgroups(id) {
  var e = aspnm_el(id);
  if (e) document.body.insertBefore(e, document.body.firstChild);
}

function aspnm_registerOnKeyDownListener() {
  var old = document.onkeydown;
  document.onkeydown = function (ev) {
    ev = ev || window.event;
    for (var i = 0; i < aspnm_accessKeys.length; i++) {
      var k = aspnm_accessKeys[i];
      if (k[0] == ev.keyCode && k[1] == ev.altKey && k[2] == ev.ctrlKey && k[3] == ev.shiftKey) {
        var e = aspnm_el(k[4]);
        if (e && e.onclick) { e.onclick(); return false; }
      }
    }
    return old ? old(ev) : true;
  };
}
