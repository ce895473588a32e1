// Popups: a hyper window is a page in a frame over the window that spawned it; the page closes it
// through its parent (ClosePopup, DoPopupWindowClose). Browser windows (GenericPopup) close
// themselves and refresh their opener.

// The application's virtual path, taken from the address this script was served from.
function AppPath() {
    var scripts = document.getElementsByTagName('script');
    for (var i = 0; i < scripts.length; i++) {
        var m = (scripts[i].getAttribute('src') || '').match(/^(.*\/)(Javascript|CommonJs)\.axd/i);
        if (m) return m[1];
    }
    return '/';
}

var HyperWindows = [];

function SpawnHyperWindow(url, width, height, onClose) {
    var box = document.createElement('div');
    box.className = 'HyperWindow';
    box.style.cssText = 'position:fixed;left:50%;top:50%;z-index:' + (10000 + HyperWindows.length) + ';background:#fff;border:1px solid #888;box-shadow:0 0 12px #666;' +
        'width:' + width + 'px;height:' + height + 'px;margin-left:' + (-width / 2) + 'px;margin-top:' + (-height / 2) + 'px';
    var close = document.createElement('a');
    close.href = 'javascript:void(0);';
    close.className = 'HyperWindowClose';
    close.style.cssText = 'position:absolute;right:4px;top:0;text-decoration:none';
    close.innerHTML = '&times;';
    close.onclick = function () { CloseHyperWindow(); return false; };
    var frame = document.createElement('iframe');
    frame.frameBorder = '0';
    frame.style.cssText = 'width:100%;height:100%;border:0';
    frame.src = url;
    box.appendChild(close);
    box.appendChild(frame);
    document.body.appendChild(box);
    HyperWindows.push({ box: box, onClose: onClose });
    return false;
}

// Closes the last hyper window; with refresh the window under it shows its data again.
function CloseHyperWindow(refresh) {
    var w = HyperWindows.pop();
    if (!w) return;
    setTimeout(function () { if (w.box.parentNode) w.box.parentNode.removeChild(w.box); }, 0);
    if (typeof w.onClose == 'function') w.onClose();
    if (refresh) {
        if (window.UpdateSidebar) UpdateGrid();
        else window.location.href = window.location.href;
    }
}

function ClosePopup() {
    if (window.parent != window && parent.CloseHyperWindow) parent.CloseHyperWindow();
    else window.close();
}

function DoPopupWindowClose() {
    if (window.parent != window && parent.CloseHyperWindow) parent.CloseHyperWindow(true);
    else {
        if (window.opener && !window.opener.closed) window.opener.location.href = window.opener.location.href;
        window.close();
    }
}

// Grows the hyper window holding this page to the page's height.
function DoResize() {
    var frame = window.frameElement;
    if (frame && frame.parentNode.className == 'HyperWindow')
        frame.parentNode.style.height = (document.documentElement.scrollHeight + 20) + 'px';
}

function GenericPopup(url, name, features) {
    var w = window.open(url, name, features);
    if (w) w.focus();
    return false;
}

function OpenNewMessage(url, width, height) {
    return SpawnHyperWindow(url, width, height, null);
}

function Popup(url, width, height) {
    return SpawnHyperWindow(url, width, height, null);
}

function PopupFilterSet(url) {
    if (url) SpawnHyperWindow(url, 700, 500, null);
}

// A preview page opened in a window of its own.
function ExpandWindow() {
    GenericPopup(window.location.href, '_blank', 'width=900,height=700,resizable=yes,scrollbars=yes');
}

function BringUpHelp(url) {
    GenericPopup(url, 'Help', 'width=900,height=700,resizable=yes,scrollbars=yes');
}

function BringUpAbout(url) {
    SpawnHyperWindow(url, 450, 200, null);
}

function BringUpWindow_SSVersion(url) {
    GenericPopup(url, '_blank', '');
}
