/*
 * Turns bound data items into HTML table rows and per-row client script at bind time, and keeps
 * both in lists that later rendering and script registration read. QuickBind or DataBind clears
 * those lists, PerformSelect fetches the data, and PerformDataBinding works out the column CSS
 * classes before it builds each row. On postback, OnLoad rebuilds the checked rows, the selected
 * index and the move requests from the posted form fields, and RaisePostBackEvent dispatches sort,
 * drag-drop and grid-setup arguments. OnPreRender raises RegenerateGrid when the grid is marked
 * changed and registers the startup script that builds the client object. Render and
 * GetRenderedTable both write the table through MultiRenderer, and a small set of settings
 * survives postbacks as a pipe-delimited control-state string because view state is switched off.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;

namespace EvbeDex.HyperControls
{
	/// <summary>
	/// Server-side data grid control that renders bound items as an HTML table
	/// together with its client-side setup script.
	/// </summary>
	[ToolboxData("<{0}:HyperGrid runat=\"server\" />")]
	public class HyperGrid : DataBoundControl, IPostBackEventHandler
	{
/// <summary>
/// Fired in the overriden Pre_Render method when the grid has changed, the content changed, or SetChanged is called
/// </summary>
public event RegenerateGridEventHandler RegenerateGrid;
#region ControlArgs
/// <summary>
/// Event handler for changes to regenerate the grid
/// </summary>
/// <param name="sender"></param>
/// <param name="args"></param>
public delegate void RegenerateGridEventHandler(object sender, EventArgs args);
/// <summary>
/// Event handler for changes when clicking column headings
/// </summary>
/// <param name="sender"></param>
/// <param name="args"></param>
public delegate void SortChangedEventHandler(object sender, SortChangedEventArgs args);
/// <summary>
/// Event handler for when the grid setup icon is clicked
/// </summary>
/// <param name="sender"></param>
/// <param name="args"></param>
public delegate void GridSetupEventHandler(object sender, EventArgs args);
/// <summary>
/// Event handler for when grid items are dropped on folder columns (requires dragDropEnabled)
/// </summary>
/// <param name="sender"></param>
/// <param name="args"></param>
public delegate void DragDropEventHandler(object sender, DragDropEventArgs args);
/// <summary>
/// Event handler for Refresh Grid Functions
/// </summary>
/// <param name="sender"></param>
/// <param name="args"></param>
public delegate void RefreshFunctionDelegate(object sender, EventArgs args);
/// <summary>
/// Event handlers for moving a row up or down (HGSortColumn); the argument is the row's id
/// </summary>
public delegate void MoveItemUp(object id);
public delegate void MoveItemDown(object id);

#endregion

#region Added Columns
/// <summary>
/// Gets the last column of the grid
/// </summary>
public HGDataColumn LastColumn
{
    get
    {
        // Returns the last entry of Columns whether or not it is visible, and null when the list
        // is empty; the private lastColumn field instead holds the last visible column.
        if (Columns.Count > 0)
            return Columns[Columns.Count - 1];
        else
            return null;
    }
}

/// <summary>
/// Adds a given column to the underlying collection. Chainable
/// </summary>
/// <param name="col"></param>
/// <returns></returns>
public HGDataColumn AddColumn(HGDataColumn col)
{
    // Returning the argument lets a caller add a column and keep configuring it in one expression.
    this.Columns.Add(col);
    return col;
}

#endregion

#region Data settings

public void QuickBind<DataType>(List<DataType> items)
{
    // Binds at once; the DataBind override below clears the cached rows first, so calling
    // QuickBind again in the same request replaces the rows instead of adding to them.
    DataSource = items;
    DataBind();
}
public void QuickBind<DataType>(DataType[] items)
{
    // Copies the array into a List so both overloads share one path.
    QuickBind<DataType>(new List<DataType>(items));
}
public override void DataBind()
{
    // PerformDataBinding only appends to sbRows, rowIds and RowJavascripts, so without this clear
    // a second bind would duplicate every row and its script.
    ClearRows();
    base.DataBind();
}
private void ClearRows()
{
    sbRows.Clear();
    rowIds.Clear();
    RowJavascripts.Clear();
}
public void QuickBind<DataType>(List<DataType> items, HyperPager pager, int countPerPage)
{
    // The pager gets the full item count, for example 45 items at 20 per page, while the grid
    // binds only the slice GetPageInList returns.
    pager.SetupPageLimits(countPerPage, items.Count);
    // Gives the pager this grid's client id.
    pager.HyperGridControl = this.ClientID;
    DataSource = pager.GetPageInList<DataType>(items);
    DataBind();
}
public void QuickBind<DataType>(DataType[] items, HyperPager pager, int countPerPage)
{
    QuickBind<DataType>(new List<DataType>(items), pager, countPerPage);
}

#endregion

#region Rendering

/// <summary>
/// Public re-render to string method
/// </summary>
/// <returns></returns>
public string GetRenderedTable()
{
    // Uses the same DoMultiRender path as Render but writes into a string, so rows must already be
    // bound or the result is only the no-items cell.
    StringBuilder sb = new StringBuilder();
    MultiRenderer mr = new MultiRenderer(sb);
    DoMultiRender(mr);
    return sb.ToString();
}

/// <summary>
/// Protected OnRegenerateGrid method, raises RegenerateGrid event
/// </summary>
protected virtual void OnRegenerateGrid()
{
    if (RegenerateGrid != null)
        RegenerateGrid(this, EventArgs.Empty);
}

protected override void OnPreRender(EventArgs e)
{
    // Changed is cleared after the event, so a SetChanged call from a RegenerateGrid handler does
    // not start another regeneration; the handler runs before the script is built, so rows it
    // rebinds appear in that script.
    if (Changed)
        OnRegenerateGrid();
    Changed = false;

    base.OnPreRender(e);

    // The resource name must match the embedded script file that defines the client HyperGrid
    // object and HGAddLoadEvent used below.
    ClientScriptProxy.Current.RegisterClientScriptResource(this, this.GetType(), "EvbeDex.HyperControls.HyperGrid.js");
    
    // The script has three parts: each column's pre-script, then each row's script in row order,
    // then a DelayedSetup function named after ClientID.
    StringBuilder sb = new StringBuilder();
    sb.AppendLine(GenerateJavascriptPre());
    foreach (string s in RowJavascripts) sb.AppendLine(s);
    // This is registered as a client script block, not a startup script, so the flag starts as
    // false on a full page load and in a partial update that brings the grid. The startup script
    // below is what sets it to true.
    ScriptManager.RegisterClientScriptBlock(this, this.GetType(), this.ClientID + "IsCallback", "var " + this.ClientID + "HGIsCallback = false;", true);
    // A grid that is not static and has rows gets the full constructor; without rows, a floating
    // preview pane gets a call with the default preview URL; otherwise an empty function is
    // emitted so the trailing call always has a target.
    if (!csinstance.StaticGrid && sbRows.Count > 0)
    {
        // In the format, {0} is the ClientID used as the global variable name, {1} the constructor
        // statement, {2} the columns' post-scripts and {3} an optional focus call; doubled braces
        // are literal braces in string.Format.
        sb.AppendFormat(" \r\n\t\t\t\tvar {0};\r\n\t\t\t\tfunction DelayedSetup{0}()\r\n\t\t\t\t{{\r\n\t\t\t\t\t{1} \r\n\t\t\t\t\t{2}\r\n\t\t\t\t\t{0}.AutoSelect();\r\n\t\t\t\t\t{3}\r\n\t\t\t\t}}\r\n\t\t\t\t",
                this.ClientID, GenerateJavascriptConstructor(), GenerateJavascriptPost(), (UseAutoFocus ? this.ClientID + ".Focus();" : ""));
    }
    else if (!string.IsNullOrEmpty(PreviewPaneCallback) && !PreviewPaneFixed)
    {
        // previewUrlDefault is static, so every grid in the application shares this value.
        string autoPreview = PreviewPaneCallback + "(\"" + previewUrlDefault + "\");";
        sb.AppendFormat("\r\n\t\t\t\tfunction DelayedSetup{0}()\r\n\t\t\t\t{{\r\n\t\t\t\t\t{1}\r\n\t\t\t\t}}\r\n\t\t\t\t", this.ClientID, autoPreview);
    }
    else
    {
        sb.AppendFormat("\r\n\t\t\t\tfunction DelayedSetup{0}()\r\n\t\t\t\t{{\r\n\t\t\t\t}}", this.ClientID);
    }
    // On first run the flag is false, so setup waits for the window load event plus a 100 ms
    // timeout; the script then sets the flag, so a later run of the same script calls setup at
    // once.
    sb.AppendFormat("\t\t\t\t\r\n\t\t\t\tif ({0}HGIsCallback)\r\n\t\t\t\t\tDelayedSetup{0}();\r\n\t\t\t\telse\r\n\t\t\t\t\tHGAddLoadEvent(function(){{setTimeout(DelayedSetup{0}, 100);}});\r\n\t\t\t\t{0}HGIsCallback = true;\r\n\t\t\t\t", this.ClientID);

    // The key includes ClientID so several grids on one page each keep their own startup script.
    ClientScriptProxy.Current.RegisterStartupScript(this, this.GetType(), this.ClientID + "Startup", sb.ToString(), true);
}

protected override void OnInit(EventArgs e)
{
    // Control state carries the cs settings because view state is disabled on the next line;
    // without this registration LoadControlState and SaveControlState would not be called.
    this.Page.RegisterRequiresControlState(this);
    this.EnableViewState = false;
    // CssClass is also the prefix for the wrapper class in DoMultiRender, for example
    // "HyperGridWrapper".
    this.CssClass = "HyperGrid";
    base.OnInit(e);
}

protected override void OnLoad(EventArgs e)
{
    // CheckedRows is rebuilt from scratch on every request from the posted form keys only.
    _CheckedRows = new List<string>();
    foreach (string reqkey in this.Page.Request.Form.Keys)
    {
        if (reqkey == null)
            continue;
        // The hidden input holds one row id prefixed with ClientID plus "_CB64_" or "_CB_"; for
        // ClientID "g1", the value "g1_CB_42" gives "42", which becomes both a checked row and
        // SelectedRow. OnlyReturnChecked skips this input.
        if (reqkey == this.ClientID + "_HiddenInput" && !OnlyReturnChecked)
        {
            string hidden = this.Page.Request.Form[reqkey];
            if (string.IsNullOrEmpty(hidden)) continue;
            try
            {
                string n;
                if (hidden.Contains("_CB64_"))
                {
                    // The base64 text comes back with '-', '.' and '~' in place of '=', '+' and
                    // '/', so those are mapped back before decoding.
                    string b64 = hidden.Substring((this.ClientID + "_CB64_").Length).Replace('-', '=').Replace('.', '+').Replace('~', '/');
                    n = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(b64));
                }
                else
                    n = (hidden.Substring((this.ClientID + "_CB_").Length));
                CheckedRows.Add(n);
                SelectedRow = n;
            }
            catch { }
        }
        if (reqkey == this.ClientID + "_HiddenLSR")
        {
            string hidden = this.Page.Request.Form[reqkey];
            if (string.IsNullOrEmpty(hidden)) continue;
            // Restores the last selected row index that the client wrote into this field.
            _selectedIndex = int.Parse(hidden);
        }
        // A checkbox without a value attribute posts "on" when checked, so each checked box adds
        // the id encoded in its name; for example the key "g1_CB_7" adds "7". The "_CB64_" test
        // must come first, and "_CB64_" names never match the "_CB_" prefix because the character
        // after CB differs.
        if (reqkey.StartsWith(this.ClientID + "_CB64_") && this.Page.Request.Form[reqkey] == "on")
        {
            string b64 = reqkey.Substring((this.ClientID + "_CB64_").Length).Replace('-', '=').Replace('.', '+').Replace('~', '/');
            try
            {
                CheckedRows.Add(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(b64)));
            }
            catch { }
        }
        else if (reqkey.StartsWith(this.ClientID + "_CB_") && this.Page.Request.Form[reqkey] == "on")
            CheckedRows.Add(reqkey.Substring((this.ClientID + "_CB_").Length));
    }
    // HGSortColumn writes "up:id" or "down:id" into the move field before posting back.
    string move = this.Page.Request.Form[this.ClientID + "_HiddenMove"];
    // A value of "up:15" raises OnMoveItemUp with "15"; the substrings skip the 3- and 5-character
    // prefixes. Only one direction is raised per request.
    if (!string.IsNullOrEmpty(move) && move.StartsWith("up:") && OnMoveItemUp != null)
        OnMoveItemUp(move.Substring(3));
    else if (!string.IsNullOrEmpty(move) && move.StartsWith("down:") && OnMoveItemDown != null)
        OnMoveItemDown(move.Substring(5));
    base.OnLoad(e);
}

protected override void LoadControlState(object savedState)
{
    // Starts from cs defaults, so any field missing from the saved string keeps its default value.
    csinstance = new cs();
    csinstance.Parse(savedState as string);
}
protected override object SaveControlState()
{
    // The string is produced by cs.ToString in the field order that cs.Parse reads back.
    return csinstance.ToString();
}
#region Accessors

/// <summary>
/// Enables or disables the control summary footer
/// </summary>
[Category("Appearance"), DefaultValue(false), Bindable(true)]
public bool ShowFooter { get { return _showFooter; } set { _showFooter = value; } }


/// <summary>
/// Gets or sets whether the control adds an autoselect as well as scroll while using javascript keystrokes.
/// </summary>
[Category("Appearance"), DefaultValue(false), Bindable(true)]
public bool UseAutoSelect { get { return csinstance.UseAutoSelect; } set { csinstance.UseAutoSelect = value; } }

/// <summary>
/// Gets or sets the current sort column and direction, as used in the sort postback arguments of the column headers.
/// </summary>
[Category("Appearance"), DefaultValue(false), Bindable(true)]
public string SortString { get { return csinstance.SortString; } set { csinstance.SortString = value; } }

/// <summary>
/// Gets or sets the ability of the control to autofocus on itself after page load
/// </summary>
[Category("Appearance"), DefaultValue(false), Bindable(true)]
public bool UseAutoFocus { get { return csinstance.UseAutoFocus; } set { csinstance.UseAutoFocus = value; } }

/// <summary>
/// Disables or enables client side rendering
/// </summary>
[Category("Behavior"), Bindable(true), DefaultValue(false)]
public bool IsStaticGrid { get { return csinstance.StaticGrid; } set { csinstance.StaticGrid = value; } }

/// <summary>
/// Only adds checked items to the CheckedRows collection
/// </summary>
[Category("Behavior"), Bindable(true), DefaultValue(false)]
public bool OnlyReturnChecked { get { return csinstance.OnlyReturnChecked; } set { csinstance.OnlyReturnChecked = value; } }
/// <summary>
/// Gets or sets the summary text in the table element (for accesibility)
/// </summary>
[Category("Accesibility"), Bindable(true), DefaultValue("")]
public string Summary { get { return csinstance.Summary; } set { csinstance.Summary = value; } }
/// <summary>
/// Gets or sets the visibility of the control
/// </summary>
public override bool Visible { get { return csinstance.Visible; } set { csinstance.Visible = value; } }

/// <summary>
/// Gets or sets the selected row index; setting it clears the selected and checked rows
/// </summary>
public int SelectedIndex
{
    get { return _selectedIndex; }
    set
    {
        // Setting an index clears SelectedRow and the checked ids; set after OnLoad, this discards
        // the checks posted in this request.
        _selectedIndex = value;
        SelectedRow = string.Empty;
        CheckedRows.Clear();
    }
}

/// <summary>
/// Sets the grid as changed to cause regeneration 
/// </summary>
public void SetChanged()
{
    // Takes effect only if called before OnPreRender, which reads and resets the flag.
    Changed = true;
}
#endregion 

#region Getters
/// <summary>
/// Gets the ids of the checked rows posted back by the client
/// </summary>
public List<string> CheckedRows { get { return _CheckedRows; } }

/// <summary>
/// Gets the checked row ids that are integers
/// </summary>
public List<int> CheckedRowIntegers
{
    get
    {
        // A new list is built on every read, and ids that are not integers are skipped: {"3", "x",
        // "10"} gives [3, 10].
        List<int> result = new List<int>();
        int value;
        foreach (string row in CheckedRows)
        {
            if (int.TryParse(row, out value))
                result.Add(value);
        }
        return result;
    }
}

/// <summary>
/// Gets the number of visible columns
/// </summary>
public int VisibleColumns
{
    get
    {
        // This count is the colspan of the no-items cell.
        int vcc = 0;
        foreach (HGDataColumn hdc in Columns)
        {
            if (!hdc.Visible)
                continue;
            vcc++;
        }
        return vcc;
    }
}
/// <summary>
/// Gets the text shown when there are no items
/// </summary>
public string NoItemsText { get { return ResourceManager.GetGlobalResourceString("@NoItemsInThisView"); } }

#endregion

#region Data binding members

protected override void PerformSelect()
{
    // Follows the DataBoundControl pattern: when bound through DataSource the DataBinding event is
    // raised before the select, and when bound through DataSourceID it is raised inside the
    // callback.
    if (!IsBoundUsingDataSourceID)
        OnDataBinding(EventArgs.Empty);
    GetData().Select(CreateDataSourceSelectArguments(), OnDataSourceViewSelectCallback);
    this.RequiresDataBinding = false;
    MarkAsDataBound();
    OnDataBound(EventArgs.Empty);
}
private void OnDataSourceViewSelectCallback(IEnumerable retrievedData)
{
    if (IsBoundUsingDataSourceID)
    {
        OnDataBinding(EventArgs.Empty);
    }
    PerformDataBinding(retrievedData);
}
#endregion

#region Column calculation
/// <summary>
/// Builds one space-separated class string per column: "lc" marks the first visible column, plus
/// "showsel" if it is a checkbox column; "rc" marks the last visible column; "al", "ar", "ac" and
/// "aj" give alignment; "nw" means no wrap; then the column's own CssClass. For example, a first
/// visible checkbox column that is centered gets "showsel lc ac".
/// </summary>
protected void CalculateColumnClasses()
{
HGDataColumn firstvisible = null;
// With no columns the earlier columnClasses dictionary is left in place.
if (Columns.Count == 0) return;
foreach (HGDataColumn hgdc in Columns)
{
  HGDataColumn c = hgdc;
  if (!c.Visible) continue;
  if (firstvisible == null)
    firstvisible = c;
  lastColumn = c;
}
columnClasses = new Dictionary<HGDataColumn, string>();
bool nextNeedsPadding = true;
// Every column gets an entry, hidden ones included, because row generation looks up classes before
// it checks visibility.
foreach (HGDataColumn hgdc in Columns)
{
  HGDataColumn c = hgdc;
  string result = "";
  if (c == firstvisible)
  {
      if (c is HGCheckBoxColumn) result += " showsel";
      result += " lc"; }
  if (c == lastColumn) result += " rc";
  switch (c.HorizontalAlign)
  {
      case HorizontalAlign.Left:
          result += " al"; break;
      case HorizontalAlign.Right:
          result += " ar"; break;
      case HorizontalAlign.Center:
          result += " ac"; break;
      case HorizontalAlign.Justify:
          result += " aj"; break;
  }
  if (c.NoWrap)
      result += " nw";
  if (!string.IsNullOrEmpty(c.CssClass))
      result += " " + c.CssClass;
  
  // The padding check also counts hidden columns. For columns A, B (unlocked), C (locked) and D
  // (unlocked): A gets no pad because the flag starts true, B gets "leftpad", C is locked, and D
  // follows a locked column, so only B is padded.
  if (!nextNeedsPadding && !c.LockedWidth) result += " leftpad";
  nextNeedsPadding = c.LockedWidth;
  columnClasses[c] = result.Trim();
}
}
#endregion

#region Rendering

protected virtual void DoMultiRender(MultiRenderer mr)
{
    // In the designer only a placeholder box with the control ID is drawn.
    if (DesignMode)
    {
        mr.Write("<div style='padding: 5px 5px 5px 5px; border: dotted 1px green; background-color: #f0fff0;'>{0}</div>", this.ID);
        return;
    }
    mr.Write("\r\n<!-- ********************************************************************************************************************* -->");
    mr.NewLineForced();
    // The wrapper div carries ClientID, and the table id, the hidden inputs and the checkbox names
    // all derive from it, matching the names that OnLoad reads.
    mr.Write("<div class=\"{0}Wrapper\" id=\"{1}\">", CssClass, ClientID);
    mr.NewLineForced();
    mr.Write("<div class=\"{0}\">", CssClass);
    mr.NewLineForced();
    mr.Write("<table class=\"{0}\"", CssClass);
    if (!string.IsNullOrEmpty(Summary))
        mr.Write(" summary=\"{0}\"", Summary.Replace('"', ' '));
    if (this.Width != Unit.Empty)
        mr.Write(" width=\"{0}\"", Width.ToString());
    mr.Write(" id=\"{0}_Table\"", ClientID);
    mr.Write(">");
    // With no rows, each checkbox column is hidden and the classes are recalculated so "lc" and
    // "rc" move to the remaining columns; the hidden flag stays set on the column objects
    // afterward.
    foreach (HGDataColumn hgdc in Columns)
        if (
            (hgdc is HGCheckBoxColumn) && (sbRows.Count == 0))
        {
            hgdc.Visible = false;
            CalculateColumnClasses();
        }
    if (sbRows.Count > 0)
    {
        RenderHeader(mr);

        RenderRows(mr);

        RenderFooter(mr);
    }
    else
    {
        // The no-items cell is written directly inside the table and spans every visible column.
        mr.Write("<td class=\"NoItems\" colspan=\"{0}\">{1}</td>", VisibleColumns, NoItemsText);
    }

    mr.NewLineForced();
    mr.Write("</table>");
    mr.NewLineForced();
    // These fields render empty; client script fills them before a postback, and OnLoad reads them
    // by these names.
    mr.Write("<input type=\"hidden\" name=\"{0}_HiddenInput\" id=\"{0}_HiddenInput\" value=\"\" />", ClientID);
    mr.Write("<input type=\"hidden\" name=\"{0}_HiddenLSR\" id=\"{0}_HiddenLSR\" value=\"\" />", ClientID);
    mr.Write("<input type=\"hidden\" name=\"{0}_HiddenMove\" id=\"{0}_HiddenMove\" value=\"\" />", ClientID);
    mr.NewLineForced();
    mr.Write("</div>");
    mr.NewLineForced();
    mr.Write("</div>");
    mr.NewLineForced();
    mr.Write("<!-- ********************************************************************************************************************* -->");
    mr.NewLineForced();
}

/// <summary>
/// Gets whether the grid setup icon is shown
/// </summary>
private bool ShowSetupGrid
{
    // The setup column appears only when an icon path is set.
    get { return !string.IsNullOrEmpty(GridSetupIcon); }
}

protected override void Render(HtmlTextWriter output)
{
    int indent = output.Indent;
    // The indent is zeroed so the writer adds no tabs to lines written by MultiRenderer, and it is
    // restored afterwards for the markup that follows.
    output.Indent = 0;

    MultiRenderer mr = new MultiRenderer(output);
    DoMultiRender(mr);
    
  output.Indent = indent;

  RenderChildren(output);
}

/// <summary>
/// Stored rows always start with either "&lt;tr class=\"" or "&lt;tr&gt;" (see GenerateRowString),
/// so both forms are handled; for example, a last row of &lt;tr class="alt"&gt; becomes &lt;tr
/// class="lastrow alt"&gt;. A single row gets only "firstrow", because the last-row branch is an
/// else.
/// </summary>
private void RenderRows(MultiRenderer mr)
{
    // Rows
    mr.NewLineForced();
    mr.Write("<tbody>");
    int count = 0;
    foreach (string str in sbRows)
    {
        string s = str;
        // Rendered First or Last row class support
        if (count == 0)
        {
            if (s.StartsWith("<tr class=\""))
                s = "<tr class=\"firstrow " + s.Substring("<tr class=\"".Length);
            else if (s.StartsWith("<tr>"))
                s = "<tr class=\"firstrow\">" + s.Substring("<tr>".Length);
        }
        else if (count == sbRows.Count - 1)
        {
            if (s.StartsWith("<tr class=\""))
                s = "<tr class=\"lastrow " + s.Substring("<tr class=\"".Length);
            else if (s.StartsWith("<tr>"))
                s = "<tr class=\"lastrow\">" + s.Substring("<tr>".Length);
        }

        mr.NewLineForced();
        mr.Write(s);
        count++;
    }
    mr.NewLineForced();
    mr.Write("</tbody>");

}

protected void RenderHeader(MultiRenderer mr)
{
    mr.NewLineForced();
    mr.Write("<thead>");
    mr.NewLineForced();
    mr.Write("<tr>");
    foreach (HGDataColumn hgc in Columns)
    {
        if (!hgc.Visible)
            continue;
        mr.NewLine();
        // The lookup needs CalculateColumnClasses to have run for this column, which
        // PerformDataBinding does; the header is only rendered when rows exist.
        string css = columnClasses[hgc];
        mr.Write("<th scope=\"col\"");
        if (!string.IsNullOrEmpty(css))
            mr.Write(" class=\"{0}\"", css.Trim());
        mr.Write(" style=\"overflow: hidden\">");
        if (hgc is HGMultiLineData)
        {
            HGMultiLineData cols = hgc as HGMultiLineData;
            for (int i = 0; i < cols.HeaderItems.Length; i++)
            {
                // Only the first header item is shown unless ShowMultipleHeaderItems is set; items
                // are separated by " / ".
                if (i >= 1 && !cols.ShowMultipleHeaderItems)
                    break;
                if (i != 0) mr.Write(" / ");
                HGMultiLineData.HGMultiHeaderItem hdri = cols.HeaderItems[i];
                if (hdri.Sortable)
                {
                    
                    // Each click toggles the sort: if the current SortString equals the ascending
                    // key, the link posts the descending key, and the reverse; otherwise it posts
                    // the default key. For example, with SortString "name asc" the link posts
                    // "sort=name desc" and shows the up image.
                    if (hdri.SortAsc == SortString)
                        mr.Write("<a class='SortableHeader' href=\"{0}\">{1}{2}</a>", Page.ClientScript.GetPostBackClientHyperlink(this, "sort=" + hdri.SortDesc), hdri.HeaderText, "<img src='" + SortUpImg + "' />");
                    else if (hdri.SortDesc == SortString)
                        mr.Write("<a class='SortableHeader' href=\"{0}\">{1}{2}</a>", Page.ClientScript.GetPostBackClientHyperlink(this, "sort=" + hdri.SortAsc), hdri.HeaderText, "<img src='" + SortDownImg + "' />");
                    else
                        mr.Write("<a class='SortableHeader' href=\"{0}\">{1}</a>", Page.ClientScript.GetPostBackClientHyperlink(this, "sort=" + hdri.SortDefault), hdri.HeaderText);
                }
                else
                {
                    // The single-argument Write is used here, so braces in header text are written
                    // as they are and not treated as format items.
                    mr.Write(hdri.HeaderText);
                }
            }
        }
        else
        {
            if (hgc.SortingEnabled)
            {
                if (hgc.SortOrderAsc == SortString)
                    mr.Write("<a class='SortableHeader' href=\"{0}\">", Page.ClientScript.GetPostBackClientHyperlink(this, "sort=" + hgc.SortOrderDesc));
                else if (hgc.SortOrderDesc == SortString)
                    mr.Write("<a class='SortableHeader' href=\"{0}\">", Page.ClientScript.GetPostBackClientHyperlink(this, "sort=" + hgc.SortOrderAsc));
                else
                    mr.Write("<a class='SortableHeader' href=\"{0}\">", Page.ClientScript.GetPostBackClientHyperlink(this, "sort=" + hgc.SortOrderDefault));
            }

            // The check-all box uses ClientID for its id and UniqueID for its name.
            if (hgc is HGCheckBoxColumn)
                mr.Write("<input type=\"checkbox\" id=\"{0}CheckAll\" name=\"{1}CheckAll\" />", ClientID, UniqueID);
            else
            {
                if (string.IsNullOrEmpty(hgc.HeaderText))
                    mr.Write("&nbsp;");
                else
                    mr.Write(hgc.HeaderText);
            }
            if (hgc.SortingEnabled)
                if (hgc.SortOrderAsc == SortString && !string.IsNullOrEmpty(SortUpImg))
                    mr.Write("<img src='" + SortUpImg + "' />");
                else if (hgc.SortOrderDesc == SortString && !string.IsNullOrEmpty(SortDownImg))
                    mr.Write("<img src='" + SortDownImg + "' />");
            if (hgc.SortingEnabled)
                mr.Write("</a>");
        }
        mr.Write("</th>");
    }
    mr.NewLine();
    // The setup cell is an extra header column; body rows offset it with colspan 2 on the last
    // visible column, and the footer adds an empty cell.
    if (ShowSetupGrid)
    {
        mr.Write("<th scope=\"col\" class='GridSetup'>");
        // A setup script runs on the client without a postback; otherwise the link posts
        // "gridsetup=true", which raises GridSetup.
        if (!string.IsNullOrEmpty(GridSetupScript))
            mr.Write("<a href=\"#\" onclick=\"{0}; return false;\"><img src='{1}' /></a>", GridSetupScript, GridSetupIcon);
        else
            mr.Write("<a href=\"{0}\"><img src='{1}' /></a>", Page.ClientScript.GetPostBackClientHyperlink(this, "gridsetup=true"), GridSetupIcon);
        mr.Write("</th>");
    }
    mr.Write("</tr>");
    mr.NewLineForced();
    mr.Write("</thead>");
}

private void RenderFooter(MultiRenderer mr)
{
    // ShowFooter is a plain field outside control state, so it must be set on every request.
    if (!ShowFooter)
        return;
    mr.NewLineForced();
    mr.Write("<tfoot>");
    mr.NewLineForced();
    mr.Write("<tr>");
    foreach (HGDataColumn hgc in Columns)
    {
        if (!hgc.Visible)
            continue;
        mr.NewLine();
        string css = columnClasses[hgc];
        mr.Write("<td");
        if (!string.IsNullOrEmpty(css))
            mr.Write(" class=\"{0}\"", css.Trim());
        mr.Write(">");
        if (string.IsNullOrEmpty(hgc.FooterText))
            mr.Write("&nbsp;");
        else
            mr.Write(hgc.FooterText);
        mr.Write("</td>");
    }
    if (ShowSetupGrid)
        mr.Write("<td></td>");
    mr.NewLine();
    mr.Write("</tr>");
    mr.NewLineForced();
    mr.Write("</tfoot>");
}
#endregion

#region Row and Javascript generation

protected override void PerformDataBinding(IEnumerable retrievedData)
{
    // Column classes are computed before any row is built, because GenerateRowString reads
    // columnClasses.
    base.PerformDataBinding(retrievedData);
    int rowId = 0;
    CalculateColumnClasses();
    if (retrievedData != null)
    {
        // Each column gets a back-reference to this grid; if several columns are checkbox columns,
        // the last one becomes CheckBoxColumn.
        foreach (HGDataColumn hgdc in Columns)
        {
            hgdc.HGGrid = this;
            if (hgdc is HGCheckBoxColumn) CheckBoxColumn = hgdc as HGCheckBoxColumn;
        }
    
        // Row numbers start at 0 for every bind and go to the columns and the row-class logic;
        // null data leaves no rows, which renders the no-items cell.
        foreach (object o in retrievedData)
        {
            sbRows.Add(GenerateRowString(o, rowId));
            RowJavascripts.Add(GenerateJavascriptRowString(o, rowId));
            rowId++;
        }
    }
}

protected virtual string GenerateJavascriptConstructor()
{
string singleClick = "";
if (SingleClickUrlColumn != null) singleClick = SingleClickUrlColumn.UrlName;
string doubleClick = "";
if (DoubleClickUrlColumn != null) doubleClick = DoubleClickUrlColumn.UrlName;

string dblClickFunc = "null";
if (!string.IsNullOrEmpty(DoubleClickCallback)) dblClickFunc = DoubleClickCallback;

string previewClickFunc = "null";
if (!string.IsNullOrEmpty(PreviewPaneCallback)) previewClickFunc = PreviewPaneCallback;

string rightClickCallback = "null";
if (!string.IsNullOrEmpty(RightClickCallback)) rightClickCallback = RightClickCallback;

string deleteKeyCallback = "null";
if(!string.IsNullOrEmpty(DeleteKeyCallback)) deleteKeyCallback = DeleteKeyCallback;

string previewUrl = "";
if (PreviewUrlColumn != null) previewUrl = PreviewUrlColumn.UrlName;
// With auto-select on and nothing selected, the first row is selected; when checked rows come from
// a postback and checkedItemsFromPostBack is set, the selection is cleared to -1.
if (csinstance.UseAutoSelect && _selectedIndex == -1)
    _selectedIndex = 0;
if (CheckedRows.Count > 0 && checkedItemsFromPostBack)
    _selectedIndex = -1;
// Builds a statement that assigns a new client HyperGrid to a global variable named after
// ClientID. Callbacks are inserted as bare names or the literal null, URL names as quoted strings,
// and booleans in lowercase as JavaScript literals. With ClientID g1 and nothing set, it begins
// "g1 = new HyperGrid('g1', true, '', '', '', null, ".
return string.Format("{0} = new HyperGrid('{0}', true, '{1}', '{2}', '{3}', {4}, {5}, {6}, {7}, {8}, {9}, {10}, '{11}', {12});",
ClientID, 
		singleClick,
		doubleClick,
        previewUrl,
        previewClickFunc,
        _selectedIndex,
        rightClickCallback,
        dblClickFunc,
        deleteKeyCallback,
        DragDropEnabled.ToString().ToLowerInvariant(),
        DragDropColumn,
        TextHelper.EscapeString(DragMultipleText),
        this.FastRender.ToString().ToLowerInvariant());
}
private string GenerateJavascriptPre()
{
    StringBuilder sb = new StringBuilder();
    foreach (HGDataColumn hgdc in Columns)
    {
        // Pre-scripts are placed ahead of all row scripts in the page script.
        sb.Append(hgdc.RenderedJavascriptPre(this.ClientID));
    }
    return sb.ToString();
}
private string GenerateJavascriptPost()
{
    StringBuilder sb = new StringBuilder();
    foreach (HGDataColumn hgdc in Columns)
    {
        // Post-scripts run inside DelayedSetup after the constructor statement.
        sb.Append(hgdc.RenderedJavascriptPost(this.ClientID));
    }
    return sb.ToString();
}
private string GenerateJavascriptRowString(object dataItem, int counter)
{
    StringBuilder sb = new StringBuilder();

    // Hidden columns also contribute row script, since this loop does not check Visible.
    foreach (HGDataColumn hgdc in Columns)
    {
        sb.Append(hgdc.RenderedJavascript(dataItem, this.ClientID, counter));
    }
    return sb.ToString();
}
private string GenerateRowString(object dataItem, int counter)
{
    StringBuilder sb = new StringBuilder();
    string classOverride = "";
    // A row-class column replaces the alternation; without one, odd rows get "alt". For row 3 with
    // a flags column marking it new, the class is "alt newrow".
    if (RowClassColumn != null)
        classOverride = RowClassColumn.ClassName(dataItem, ClientID, counter);
    else if (counter % 2 == 1)
        classOverride = "alt";
    if (FlagsColumn != null && FlagsColumn.IsNew(dataItem, ClientID, counter)) classOverride += " newrow";
    if (FlagsColumn != null && FlagsColumn.IsDeleted(dataItem, ClientID, counter)) classOverride += " deletedrow";
    if (CheckBoxColumn != null && CheckBoxColumn.IsSelected(dataItem, counter)) classOverride +=" selected";

    sb.Append("<tr");
    if (!string.IsNullOrEmpty(classOverride))
        sb.AppendFormat(" class=\"{0}\"", classOverride.Trim());
    sb.Append(">");
    sb.Append("\r\n");

    foreach (HGDataColumn hgdc in Columns)
    {
        // Row ids come from the checkbox column before the visibility check, so they are collected
        // even when that column is hidden, one id per row per bind.
        if (hgdc is HGCheckBoxColumn)
        {
            HGCheckBoxColumn hgcbc = hgdc as HGCheckBoxColumn;
            rowIds.Add(hgcbc.GetID(dataItem, ClientID, counter));
        }
        if (!hgdc.Visible)
            continue;
        string css = columnClasses[hgdc];
        sb.Append("  ");
        sb.Append("<td");
        if (!string.IsNullOrEmpty(css))
            sb.AppendFormat(" class=\"{0}\"", css.Trim());
        // Widens the last visible cell over the setup column that the header adds.
        if (lastColumn == hgdc && ShowSetupGrid)
            sb.Append(" colspan=\"2\"");
        sb.Append(">");
        sb.Append(hgdc.RenderedString(dataItem, ClientID, counter));
        sb.Append("</td>");
        sb.Append("\r\n");
    }
    sb.Append("</tr>");
    return sb.ToString();
}

#endregion

#region PostBack members

/// <summary>
/// Writes rendered output to a StringBuilder or an HtmlTextWriter
/// </summary>
protected class MultiRenderer
{
    /// <summary>
    /// Holds one target, set by whichever constructor was used; every method writes to whichever
    /// target is not null.
    /// </summary>
    private StringBuilder sb = null;
    private HtmlTextWriter tw = null;
    public MultiRenderer(StringBuilder _sb)
    {
        sb = _sb;
    }
    public MultiRenderer(HtmlTextWriter _tw)
    {
        tw = _tw;
    }
    /// <summary>
    /// Identical to NewLineForced.
    /// </summary>
    public void NewLine()
    {
        NewLineForced();
    }

    public void NewLineForced()
    {
        if (sb != null)
            sb.Append("\r\n");
        if (tw != null)
            tw.Write("\r\n");
    }

    public void Write(string s)
    {
        if (sb != null)
            sb.Append(s);
        if (tw != null)
            tw.Write(s);
    }

    /// <summary>
    /// Uses composite formatting, so literal braces in the format must be doubled.
    /// </summary>
    public void Write(string s, params object[] objs)
    {
        if (sb != null)
            sb.AppendFormat(s, objs);
        if (tw != null)
            tw.Write(s, objs);
    }

}
/// <summary>
/// Holds the settings kept across postbacks in control state, serialized in a fixed order. Summary
/// and SortString are URL-encoded so a '|' inside them cannot break the split. With defaults,
/// ToString gives "True|True||False|True||False".
/// </summary>
protected class cs
{
    public override string ToString()
    {
        return string.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}", Visible, UseAutoSelect, HttpUtility.UrlEncode(Summary), StaticGrid, UseAutoFocus, HttpUtility.UrlEncode(SortString), OnlyReturnChecked);
    }
    public void Parse(string s)
    {
        // visible, autoselect, summary, staticgrid, autofocus, sortstring, onlyreturnchecked
        string[] tokens = s.Split('|');
        // Tokens past the seventh are ignored, and a shorter string leaves the remaining fields at
        // their defaults.
        for (int i = 0; i < tokens.Length; i++)
        {
            switch (i)
            {
                case 0:
                    Visible = bool.Parse(tokens[i]);
                    break;
                case 1:
                    UseAutoSelect = bool.Parse(tokens[i]);
                    break;
                case 2:
                    Summary = HttpUtility.UrlDecode(tokens[i]);
                    break;
                case 3:
                    StaticGrid = bool.Parse(tokens[i]);
                    break;
                case 4:
                    UseAutoFocus = bool.Parse(tokens[i]);
                    break;
                case 5:
                    SortString = HttpUtility.UrlDecode(tokens[i]);
                    break;
                case 6:
                    OnlyReturnChecked = bool.Parse(tokens[i]);
                    break;
            }
        }
    }
    public bool Visible = true;
    public bool UseAutoSelect = true;
    public bool UseAutoFocus = true;
    public string Summary = string.Empty;
    public bool StaticGrid = false;
    public string SortString = string.Empty;
    public bool OnlyReturnChecked = false;
}
/// <summary>
/// Fired when the column header is clicked and row orders change. NOT fired when
/// single clicking rows.
/// </summary>
public event SortChangedEventHandler SortChanged;
/// <summary>
/// Carries the new SortString after a header click.
/// </summary>
public class SortChangedEventArgs : EventArgs
{
    private string _sortString;
    public string SortString { get { return _sortString; } }
    public SortChangedEventArgs(string sortstring)
    {
        _sortString = sortstring;
    }
}
protected virtual void OnSortChanged(SortChangedEventArgs e)
{
    if (SortChanged != null)
        SortChanged(this, e);
}
/// <summary>
/// Fired when the grid setup icon is clicked
/// </summary>
public event GridSetupEventHandler GridSetup;
protected virtual void OnGridSetup()
{
    if (GridSetup != null)
        GridSetup(this, EventArgs.Empty);
}
/// <summary>
/// Fired when grid items have been dropped onto a folder
/// </summary>
public event DragDropEventHandler DragDropped;
/// <summary>
/// Fired on load when an HGSortColumn arrow was clicked
/// </summary>
public event MoveItemUp OnMoveItemUp;
public event MoveItemDown OnMoveItemDown;
public class DragDropEventArgs : EventArgs
{
    private string _folder;
    public string DropFolder { get { return _folder; } }
    public DragDropEventArgs(string folder)
    {
        _folder = folder;
    }
}
protected virtual void OnDragDropped(DragDropEventArgs e)
{
    if (DragDropped != null)
        DragDropped(this, e);
}

/// <summary>
/// "sort=" on its own clears the sort; "sort=name desc" stores "name desc" in control state, so the
/// next header render shows it, and then raises SortChanged. A "dragdropped=" argument is
/// URL-decoded after its 12-character prefix; other arguments are ignored.
/// </summary>
public void RaisePostBackEvent(string eventArgument)
{
    if (eventArgument.StartsWith("sort="))
    {
        if (eventArgument.Length == 5)
            SortString = string.Empty;
        else
            SortString = eventArgument.Substring(5);
        OnSortChanged(new SortChangedEventArgs(SortString));
    }
    else if (eventArgument.StartsWith("dragdropped="))
    {
        string url = HttpUtility.UrlDecode(eventArgument.Substring(12));
        OnDragDropped(new DragDropEventArgs(url));
    }
    else if (eventArgument.StartsWith("gridsetup="))
    {
        OnGridSetup();
    }

}
/// <summary>
/// Subscribes one handler to both SortChanged and RegenerateGrid; for sorting it receives
/// SortChangedEventArgs typed as EventArgs. Calling this twice subscribes the handler twice.
/// </summary>
public void InitRefreshFunctions(RefreshFunctionDelegate F)
{
    SortChanged += new SortChangedEventHandler(F.Invoke);
    RegenerateGrid += new RegenerateGridEventHandler(F.Invoke);
}

#endregion
#endregion
#region Properties

/// <summary>
/// Columns render in list order, and hidden columns still take part in row scripts and row ids.
/// </summary>
public List<HGDataColumn> Columns = new List<HGDataColumn>();
public HGFlagsColumn FlagsColumn = null;
public HGRowClassOverrideColumn RowClassColumn = null;
protected List<string> sbRows = new List<string>();
/// <summary>
/// Filled during binding with one id per row from the checkbox column, and cleared by DataBind.
/// </summary>
public List<string> rowIds = new List<string>();
protected List<string> RowJavascripts = new List<string>();
internal bool checkedItemsFromPostBack = false;
public HGUrlColumn SingleClickUrlColumn = null,
                   DoubleClickUrlColumn = null,
                   PreviewUrlColumn = null;
public string PreviewPaneCallback = "";
public bool PreviewPaneFixed = false;
public string DoubleClickCallback = "";
public string RightClickCallback = "";
public string DeleteKeyCallback = "";
public bool DragDropEnabled = false;
/// <summary>
/// Passed as a number to the client constructor.
/// </summary>
public int DragDropColumn = 2;
/// <summary>
/// Passed to the client constructor after TextHelper.EscapeString.
/// </summary>
public string DragMultipleText = "{0} selected items";
public bool FastRender = false;
public string GridSetupIcon = "";
public string GridSetupScript = "";
protected HGCheckBoxColumn CheckBoxColumn = null;
public string SortUpImg = string.Empty;
public string SortDownImg = string.Empty;
protected List<string> _CheckedRows = new List<string>();
/// <summary>
/// Static, so it is shared by every grid instance and every request.
/// </summary>
public static string previewUrlDefault = "";
/// <summary>
/// Set from the hidden input in OnLoad and cleared by the SelectedIndex setter.
/// </summary>
public string SelectedRow = string.Empty;
/// <summary>
/// -1 means no selection until the posted value or auto-select sets one.
/// </summary>
protected int _selectedIndex = -1;
/// <summary>
/// Not persisted, so SetChanged affects only the current request.
/// </summary>
protected bool Changed = false;
protected cs csinstance = new cs();
bool _showFooter = false;
/// <summary>
/// Keyed by column object and rebuilt by CalculateColumnClasses; header, footer and row rendering
/// all read it.
/// </summary>
protected Dictionary<HGDataColumn, string> columnClasses = new Dictionary<HGDataColumn, string>();
/// <summary>
/// The last visible column, set in CalculateColumnClasses; it differs from the public LastColumn
/// property.
/// </summary>
private HGDataColumn lastColumn = null;
#endregion
	}
}
