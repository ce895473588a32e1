// Context menus: a right click on a registered control, or anywhere for the main context menu,
// shows the menu at the pointer.
var aspnm_contextMenus = [], aspnm_contextControls = [], aspnm_contextMenuCount = 0;
var aspnm_mainContextMenu = null, aspnm_shownContextMenu = null;

document.oncontextmenu = function (ev) {
  ev = ev || window.event;
  var target = ev.target || ev.srcElement, menu = null;
  for (var t = target; t && !menu; t = t.parentNode)
    for (var i = 0; i < aspnm_contextMenuCount; i++)
      if (t.id && t.id == aspnm_contextControls[i]) menu = document.getElementById(aspnm_contextMenus[i]);
  menu = menu || aspnm_mainContextMenu;
  if (!menu) return true;
  aspnm_hideContextMenu();
  var de = document.documentElement;
  menu.style.left = (ev.clientX + (window.pageXOffset || de.scrollLeft)) + 'px';
  menu.style.top = (ev.clientY + (window.pageYOffset || de.scrollTop)) + 'px';
  menu.style.visibility = 'visible';
  aspnm_shownContextMenu = menu;
  return false;
};

function aspnm_hideContextMenu() {
  aspnm_hideAllGroups();
  if (aspnm_shownContextMenu) aspnm_shownContextMenu.style.visibility = 'hidden';
  aspnm_shownContextMenu = null;
}

document.onclick = aspnm_hideContextMenu;
