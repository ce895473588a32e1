// The shell (Root.Master): sections of the navigator, the side panel, the content frame and the
// hash cookie the server reads (STHashCookie: TopBarSection and the t_ tree toggles). A page in
// the content frame or in a popup reaches these through top.

function GetHashCookie() {
    var values = {}, m = document.cookie.match(/(?:^|;\s*)STHashCookie=([^;]*)/);
    if (m && m[1]) {
        var pairs = m[1].split('&');
        for (var i = 0; i < pairs.length; i++) {
            var kv = pairs[i].split('=');
            if (kv[0]) values[decodeURIComponent(kv[0].replace(/\+/g, ' '))] = decodeURIComponent((kv[1] || '').replace(/\+/g, ' '));
        }
    }
    return values;
}

function SaveHashCookie(values) {
    var pairs = [];
    for (var k in values) pairs.push(encodeURIComponent(k) + '=' + encodeURIComponent(values[k]));
    document.cookie = 'STHashCookie=' + pairs.join('&') + '; path=/';
}

function SetCookieValue(key, value) {
    var values = GetHashCookie();
    values[key] = value;
    SaveHashCookie(values);
}

// The server copies the tree toggles into the session on each load; the cookie then drops them.
function ClearTreeToggle() {
    var values = GetHashCookie();
    for (var k in values) if (k.indexOf('t_') == 0) delete values[k];
    SaveHashCookie(values);
}

function ShellWindow() {
    return top.UpdateSidebar ? top : window;
}

// Opens a section: its page in the content frame (when given) and its panel, which the server
// loads on the postback from the TopBarSection cookie value.
function ShowSection(name, page) {
    var shell = ShellWindow();
    shell.currentSection = name;
    SetCookieValue('TopBarSection', name);
    if (page) UpdateFrame(page);
    shell.UpdateSidebar(name);
}

// Reloads the side panel, or opens the named section's panel when there is one.
function UpdateSection(name) {
    var shell = ShellWindow(), link = shell.document.querySelector('.HeaderNavigatorSidebar a[section="' + name + '"]');
    if (link) shell.ShowSection(name);
    else shell.UpdateSidebar(shell.currentSection);
}

function UpdateGrid() {
    UpdateSection('reload');
}

function ReloadLeftBar() {
    if (window.parent != window && parent.CloseHyperWindow) parent.CloseHyperWindow();
    UpdateSection('reload');
}

// Marks the current section in the navigator once the panel has loaded.
function SidebarAjaxLoaded() {
    var links = document.querySelectorAll('.HeaderNavigatorSidebar a[section]');
    for (var i = 0; i < links.length; i++)
        links[i].className = links[i].getAttribute('section') == window.currentSection ? 'selected' : '';
}

function UpdateFrame(url) {
    var frame = ShellWindow().frames['ContentFrame'];
    if (frame) frame.location.href = url;
    else window.location.href = url;
}

// A page loaded in the content frame tells the shell its address and title.
function UpdateCurrentPage(url) {
    currentPage = url;
    var frame = frames['ContentFrame'], title = document.getElementById('ctl00_PageTitle');
    if (frame && frame.document.title) {
        document.title = frame.document.title;
        if (title) title.value = frame.document.title;
    }
}

function NavPreviewPane(url) {
    if (url) UpdateFrame(url);
}

function OpenSite(url) {
    if (url) UpdateFrame(url);
}

// The delete key of a panel's grid, or a confirmed delete: the page's own delete menu item.
function DoDelete() {
    var item = document.querySelector('[id$="_menuDelete"] a') || document.querySelector('[id$="_btnDelete"] a');
    if (item) item.click();
}

function MultipleSitesSelected() {
    UpdateFrame(ShellWindow().document.getElementById('ctl00_ContentFrame').getAttribute('src'));
}

// The events panel: folders (event groups) of its tree are added, renamed and deleted in a
// popup; a click or right-click on a folder selects it.
function EventFolderUrl(query) {
    return AppPath() + 'UserControls/Popups/frmEventGroup.aspx' + query;
}

function SelectedEventFolder() {
    return document.querySelector('.RadTreeView a.selected[folder]');
}

function AddFolder() {
    SpawnHyperWindow(EventFolderUrl(document.querySelector('.RadTreeView a[level="system"]') ? '?level=system' : ''), 500, 250, null);
}

function EditFolder() {
    var folder = SelectedEventFolder();
    if (folder) SpawnHyperWindow(EventFolderUrl('?level=' + folder.getAttribute('level') + '&editfolder=' + encodeURIComponent(folder.getAttribute('folder'))), 500, 250, null);
}

function DeleteFolder() {
    var folder = SelectedEventFolder();
    if (folder) SpawnHyperWindow(EventFolderUrl('?level=' + folder.getAttribute('level') + '&deletefolder=' + encodeURIComponent(folder.getAttribute('folder'))), 500, 250, null);
}

// Links of the side panel open in the content frame; a tree's context menu runs the folder
// commands in its order (new, edit, delete).
function PanelLinkClicked(e) {
    var a = e.target;
    while (a && a.tagName != 'A') a = a.parentNode;
    if (!a || !ShellWindow().frames['ContentFrame'] || !a.closest || !a.closest('.StyledUpdatePanel')) return;
    if (a.hasAttribute('folder') || a.closest('.RadTreeView')) {
        var selected = document.querySelectorAll('.RadTreeView a.selected');
        for (var i = 0; i < selected.length; i++) selected[i].className = selected[i].className.replace(/ ?selected/, '');
        if (a.hasAttribute('folder')) a.className += ' selected';
    }
    if (a.parentNode.parentNode.className == 'RadMenu_Context' && e.type == 'click') {
        var items = a.parentNode.parentNode.getElementsByTagName('a');
        for (var j = 0; j < items.length; j++) if (items[j] == a) [AddFolder, EditFolder, DeleteFolder][j]();
        e.preventDefault();
        return;
    }
    var href = a.getAttribute('href');
    if (e.type == 'click' && !e.defaultPrevented && href && href.charAt(0) != '#' && href.indexOf('javascript:') != 0 && !a.target) {
        UpdateFrame(a.href);
        e.preventDefault();
    }
}

if (document.addEventListener) {
    document.addEventListener('click', PanelLinkClicked, false);
    document.addEventListener('contextmenu', PanelLinkClicked, false);
}

// The alerts popup opens by itself when the shell was loaded with alerts due.
if (window.addEventListener) window.addEventListener('load', function () {
    if (window.AlertsPopupOnLoad && window.DoAlertsPopup) DoAlertsPopup();
}, false);
