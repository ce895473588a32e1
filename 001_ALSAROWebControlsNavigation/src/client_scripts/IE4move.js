// Dragging a menu by its grip item.
var aspnm_dragMenu = null, aspnm_dragX = 0, aspnm_dragY = 0;
var aspnm_floatMoved = false, aspnm_dragsFloating = _is_floating_menu_;

function aspnm_startDragging(menuId, ev) {
  ev = ev || window.event;
  aspnm_dragMenu = document.getElementById(menuId);
  if (!aspnm_dragMenu) return;
  aspnm_hideAllGroups();
  var r = aspnm_pageXY(aspnm_dragMenu);
  aspnm_dragMenu.style.position = 'absolute';
  aspnm_dragX = ev.clientX - r.x;
  aspnm_dragY = ev.clientY - r.y;
  document.onmousemove = function (e) {
    e = e || window.event;
    aspnm_dragMenu.style.left = (e.clientX - aspnm_dragX) + 'px';
    aspnm_dragMenu.style.top = (e.clientY - aspnm_dragY) + 'px';
    return false;
  };
}

// A floating menu that was dragged stays where it was dropped.
function aspnm_stopDragging(ev) {
  document.onmousemove = null;
  if (aspnm_dragMenu && aspnm_dragsFloating) aspnm_floatMoved = true;
  aspnm_dragMenu = null;
}
