// Report scripts: the data-mining links of the report viewer's tables, the data-mining popup's
// GetReportDataMine and the print preview's GenerateReportItem.

// The application's root, taken from the address of the page (all report pages are under Client/).
function ReportsRoot() {
    return location.pathname.replace(/\/Client\/.*$/i, '/');
}

function ReportsEncode(text) {
    var div = document.createElement('div');
    div.appendChild(document.createTextNode(text == null ? '' : text));
    return div.innerHTML;
}

// Print preview: fetches the report's data (ReportData.ashx/<report>?<inputs>) and writes its tables.
function GenerateReportItem(query) {
    var request = new XMLHttpRequest();
    request.open('GET', ReportsRoot() + 'Common/HttpHandlers/ReportData.ashx/' + query + '&outputFormat=json');
    request.onload = function () {
        var report = JSON.parse(request.responseText), html = '';
        (report.reportItems || []).forEach(function (item) {
            html += '<h2 class="report-name">' + ReportsEncode(item.query.reportName) + '</h2><table class="ReportTable"><thead><tr>';
            (item.cols || []).forEach(function (col) { html += '<th>' + ReportsEncode(col.label) + '</th>'; });
            html += '</tr></thead><tbody>';
            (item.rows || []).forEach(function (row) {
                html += '<tr>';
                row.c.forEach(function (point) { html += '<td>' + ReportsEncode(point.f != null ? point.f : point.v) + '</td>'; });
                html += '</tr>';
            });
            html += '</tbody></table>';
        });
        var div = document.createElement('div');
        div.className = 'report';
        div.innerHTML = html;
        document.forms[0].appendChild(div);
    };
    request.send();
}

// Data-mining popup: shows the chosen report of the page or visitor in the shell's content frame.
function GetReportDataMine(file, reportId) {
    var url = ReportsRoot() + 'Client/frmViewReports.aspx?ReportType=Interactive&subReportName=' + encodeURIComponent(reportId) + '&file=' + encodeURIComponent(file);
    var shell = window.opener ? window.opener.top : window.top;
    if (shell.UpdateFrame)
        shell.UpdateFrame(url);
    else
        shell.location.href = url;
    if (window.opener)
        window.close();
    else if (window.ClosePopup)
        ClosePopup();
}

// A page (or visitor IP) of a report table opens the data-mining popup for it.
document.addEventListener('click', function (e) {
    var link = e.target.closest ? e.target.closest('td.url a.opendown, td.ip div.a a') : null;
    if (!link)
        return;
    e.preventDefault();
    var ip = link.closest('td.ip') != null;
    var url = ReportsRoot() + 'Client/Popups/frmDataMine.aspx?miningset=' + (ip ? 'IPAddress' : 'Url') + '&file=' + encodeURIComponent(link.getAttribute(ip ? 'href' : 'relhref'));
    if (window.SpawnHyperWindow)
        SpawnHyperWindow(url, 500, 250, null);
    else
        window.open(url, 'DataMine', 'width=500,height=250');
});
