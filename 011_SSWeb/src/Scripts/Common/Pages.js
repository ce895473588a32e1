// Functions that the pages' own markup and code call: grid callbacks, search boxes, popups'
// results and page methods.

// Enter in a search box runs the search.
function EnterHandler(e, search) {
    if ((e.keyCode || e.which) != 13) return true;
    search();
    return false;
}

// Alerts: the second value of a condition shows for the ranges (Between, Outside).
function CheckCondition(selectId, secondId) {
    var select = document.getElementById(selectId), second = document.getElementById(secondId);
    if (select && second) second.style.display = select.value == 'Between' || select.value == 'Outside' ? '' : 'none';
}

// Grid setup: the header checkbox checks or clears every column.
function ToggleCheckboxes() {
    var all = document.getElementById('chkallcolumn'), boxes = document.querySelectorAll('.HyperGrid input[type=checkbox]');
    for (var i = 0; i < boxes.length; i++) if (boxes[i] != all) boxes[i].checked = all.checked;
}

// Logs: the log text fills the window below the page's header.
function setLogViewHeight() {
    var view = document.querySelector('.main textarea, .main pre');
    if (view) view.style.height = Math.max(200, window.innerHeight - view.getBoundingClientRect().top - 20) + 'px';
}

function SiteUrlUndefined() {
    alert(confirmationDialogKeys && confirmationDialogKeys['@SiteUrlUndefined'] || 'The site has no URL.');
    return false;
}

// Date pickers: the popup button opens the picker's calendar or clock.
function CalendarPopup(picker, kind) {
    if (picker) kind == 'time' ? picker.showTimePopup() : picker.showPopup();
    return false;
}

// Grids whose rows open a page: in the page itself, or in a popup for the ones edited there.
function DoubleClick(url) {
    if (url) window.location.href = url;
}

function PageDetails(url) {
    if (url) window.location.href = url;
}

function ItemSelectedSystem(url) {
    if (url) window.location.href = url;
}

function ItemSelectedSnoozed(url) {
    if (url) window.location.href = url;
}

// A popup that changed the page's data: the page posts back and shows it again.
function DoRefresh() {
    __doPostBack('', '');
}

function refreshGrid() {
    __doPostBack('', '');
}

// A skin changed: the shell loads again in it.
function refresh() {
    ShellWindow().location.reload();
}

// A delete confirmed in its popup: the page under it shows its data again.
function HandleDeletionSuccess() {
    if (window.parent != window && parent.CloseHyperWindow) parent.CloseHyperWindow(true);
    else DoPopupWindowClose();
}

// Sites: the status columns are filled from the page method once the grid is shown.
function SiteInfoCallback(siteIds) {
    if (!siteIds.length || !window.PageMethods || !PageMethods.SiteInfoLookup) return;
    PageMethods.SiteInfoLookup(siteIds, function (data) {
        for (var i = 0; i < data.length; i++) {
            var currently = document.getElementById('spnCurrently' + data[i].siteId), status = document.getElementById('spnCurrentState' + data[i].siteId);
            if (currently) currently.innerHTML = data[i].currently;
            if (status) status.innerHTML = data[i].status;
        }
    });
}

// Site details and site tuning: the status fields are filled from the page's UpdateData method,
// again while a scan runs, for the site the page names or else the one of its address.
var UpdateFields = { LogActionControl: 'LogImportStatus', LogSummary: 'LogsImported', SeoSummaryControl: 'SeoStatus', TuningSummaryControl: 'TuningStatus' };

function Update(siteId) {
    if (!window.PageMethods || !PageMethods.UpdateData) return;
    var m = window.location.search.match(/[?&]SiteID=(\d+)/i);
    siteId = siteId || (m ? parseInt(m[1], 10) : 0);
    PageMethods.UpdateData(siteId, function (data) {
        for (var k in data) {
            var el = document.getElementById(UpdateFields[k] || k);
            if (el && typeof data[k] == 'string') el.innerHTML = data[k];
        }
        if (data.IsDone === false) setTimeout(function () { Update(siteId); }, 10000);
    });
}

// SEO evaluation: with several campaigns the user picks one in a popup; the page then adds its
// selected items to that campaign (its add button posted again with the campaign's guid).
function ShowSeoCollectionPopup() {
    SpawnHyperWindow(AppPath() + 'Client/Popups/frmSeoAddItems.aspx', 400, 200, null);
}

function SetSelectedSeoCollection(guid) {
    var page = window.parent, field = page.document.querySelector('[id$="txtCollectionGuid"]');
    var add = page.document.querySelector('[id$="btnAddKeywords"], [id$="btnAddCompetitors"]');
    ClosePopup();
    if (field && add) {
        field.value = guid;
        add.click();
    }
}

// SEO retrieval popups: the page method tells the progress (-1 when done), shown in the progress
// table; once done the page shows its results.
function RetrievalProgress(arg) {
    if (!window.PageMethods || !PageMethods.GetProgress) return;
    PageMethods.GetProgress(arg, function (percent) {
        if (percent == -1) {
            var show = document.querySelector('[id$="lnkShowResults"]');
            if (show) show.click();
            return;
        }
        var table = document.querySelector('[id$="tblProgress"]');
        if (table) table.setAttribute('title', percent + '%');
        setTimeout(function () { RetrievalProgress(arg); }, 2000);
    });
}

function KeywordRetrievalCallback(data) {
    RetrievalProgress(data);
}

function CompetitorRetrievalCallback(siteId) {
    RetrievalProgress(parseInt(siteId, 10));
}

// Keyword evaluation: the search counts still pending are asked for until none is, then the
// grid is shown again.
function BeginGetSearchCounts(siteId) {
    if (!window.PageMethods || !PageMethods.GetSearchCounts) return;
    PageMethods.GetSearchCounts(siteId, function (data) {
        if (data.moreUpdatesPending) setTimeout(function () { BeginGetSearchCounts(siteId); }, 5000);
        else {
            var refresh = document.querySelector('[id$="btnRefreshGridDummy"]');
            if (refresh) refresh.click();
        }
    });
}
