/*
 * Builds the username report. It gathers text stats keyed by username, with "No Username" as the
 * label for missing ones, and turns that hashtable into a table with a UserName column. The table
 * is then sorted and limited for the query, and the footer is taken from the same
 * CommonQueryFunctions instance. AlreadySorted is set so that the query does not sort again.
 */
using System.Data;

using SStatSvc.Config;
using SStatSvc.Utility;
using SStatSvc.Communication;
using SStatSvc.Stats;

using EvbeDex.Web;

using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

namespace SStatSvc.Queries
{
    public class Username
    {
        public Username() {}

        #region Function Lists
        public static void fUserName(StatsQuery query, ref QueryDataReturn ret)
        {
            UsernameStatsItem fld = new UsernameStatsItem(query.details);
            System.Collections.Hashtable ht = query.GetTextStatsItemHT(fld, "username", "No Username");

            CommonQueryFunctions tempRet = new CommonQueryFunctions();
            System.Data.DataTable tempRet2 = SStatSvc.Queries.CommonQueryFunctions.HashtableToDataTable(ht, "UserName");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(tempRet2, tempRet, query);
            ret.FooterData = tempRet.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;


        }
        #endregion

    }
}
