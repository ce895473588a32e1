namespace SStatSvc.LogFiles.Smarter
{
	using System;
	using System.Data;
  using EvbeDex.Common;
  using SStatSvc.Config;
  using SStatSvc.LogFiles.Smarter.Lookups;
  using SStatSvc.SQL;

	/// <summary>
	/// Answers queries against the active sessions table.
	/// </summary>
	public class SessionQuery : SStatSvc.Stats.StatsItemBase
	{
    private SiteSettings details = null;
    /// <summary>
    /// Constructor
    /// </summary>
    public SessionQuery(SiteSettings detailsIn)
    {
      details = detailsIn;
      // Declares the only table this class answers for.
      TableNames = new string[] { "factivesessions" };
    }

    /// <summary>
    /// This class returns text and a count of that text.  Used by certain queries.
    /// </summary>
    protected class QueryReturnItem
    {
      public string Text;
      public long PageViews = 0;
    }

    /// <summary>
    /// This method parses the query and returns the results.
    /// </summary>
    /// <param name="qi">Query to parse.</param>
    /// <returns>DataTable with the results of the parsed query.</returns>
    public override DataTable ExecuteQuery(SStatSvc.SQL.SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, SStatSvc.Communication.QueryTask task)
    {
      // The table name is matched case-insensitively; any other name returns null.
      switch (qi.fromClause.ToLower())
      {
        case "factivesessions":
          return fActiveSessions(qi, details, dateStart, dateEnd, topCount);
      }
      return null;
    }

    /// <summary>
    /// This method handles returning the active sessions data.  The sessions are loaded from the active sessions file,
    /// and we do some lookups to put the data into a usable form.
    /// </summary>
    /// <param name="qi">Query to parse.</param>
    /// <returns>DataTable with the results of the parsed query.</returns>
    private DataTable fActiveSessions(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount)
    {
      Lookup_ClientIP lookupClientIP = new Lookup_ClientIP(details.FullSmarterLogPath, true);
      LookupFile_String_ByID lookupPath = LookupSupport.GetURIStemLookup_ByID(details);
      LookupFile_String_ByID lookupUAs = LookupSupport.GetUserAgentsLookup_ByID(details);
      SessionItemRecord[] sessionItems = SessionFileReader.LoadActiveSessionsFile(details.FullSmarterLogPath);
      DataTable dt = new DataTable("results");
      dt.Columns.Add("IP", typeof(string));
      dt.Columns.Add("DateFirstHit", typeof(DateTime));
      dt.Columns.Add("DateLastHit", typeof(DateTime));
      dt.Columns.Add("Hits", typeof(int));
      dt.Columns.Add("Views", typeof(int));
      dt.Columns.Add("EntryPoint", typeof(string));
      dt.Columns.Add("CurrentPage", typeof(string));
      dt.Columns.Add("Browser", typeof(string));
      dt.Columns.Add("Platform", typeof(string));
      dt.Columns.Add("Bandwidth", typeof(double));
      foreach (SessionItemRecord item in sessionItems)
      {
        // The lookups are keyed by day, so each is pointed at the day the session began before its
        // IDs are resolved.
        lookupClientIP.Day = item.SessionBegin;
        lookupPath.Day = item.SessionBegin;
        lookupUAs.Day = item.SessionBegin;
        DataRow row = dt.NewRow();
        row[0] = lookupClientIP.GetValue(item.ClientIPID);
        // Stored times are shifted by the site's offset in minutes; with an offset of -300, a
        // 15:00 session begin shows as 10:00.
        row[1] = item.SessionBegin.AddMinutes(details.TimezoneOffset);
        row[2] = item.SessionEnd.AddMinutes(details.TimezoneOffset);
        // Hits counts every recorded path entry, page view or not.
        row[3] = item.URIStemPath.Count;
        row[4] = 0;
        row[5] = "";
        row[6] = "";
        foreach (int uriStem in item.URIStemPath)
        {
          string value = lookupPath.GetValue(uriStem);
          if (Hit.IsPageView(value, details))
          {
            // Counts only hits whose path passes Hit.IsPageView, so Views is at most Hits; a
            // session with no page views keeps 0 and empty entry and current pages.
            row[4] = (int)row[4] + 1;
            // The empty string marks "not yet set", so the first page view becomes the entry point
            // and later ones never replace it.
            if ((string)row[5] == "")
              row[5] = value;
            // Overwritten on every page view, so after the loop this holds the last page view in
            // path order.
            row[6] = value;
          }
        }
        string userAgent = lookupUAs.GetValue(item.UserAgentID);
        UserAgentInfo uai = SStatSvc.Config.MasterUserAgentList.instance.GetUserAgentInfo(userAgent);
        // Trim drops the space left when browser or version is empty.
        row[7] = (uai.browser + " " + uai.browserversion).Trim();
        row[8] = uai.platform;
        row[9] = MathFunctions.BytesToKBytes(item.Bandwidth);
        dt.Rows.Add(row);
      }
      return dt;
    }

  }
}
