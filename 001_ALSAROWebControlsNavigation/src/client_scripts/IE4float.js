// Keeps a floating menu at its place in the window while the page scrolls or resizes.
function aspnm_float() {
  var menu = document.getElementById(_floating_menu_);
  if (!menu || (typeof(aspnm_floatMoved) != 'undefined' && aspnm_floatMoved)) return;
  aspnm_positionMenu(menu, _floating_alignment, _floating_offsetX, _floating_offsetY);
  menu.style.visibility = 'visible';
}
window.onscroll = aspnm_float;
window.onresize = aspnm_float;
aspnm_float();
