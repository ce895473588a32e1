/*
 * Exposes two SOAP web methods that report bandwidth per site for a date range. Each one
 * authenticates the caller, fills a SQL function call's placeholders with the site ID and quoted
 * date strings, and runs the query on the chosen server through ServiceCommunication. Each row
 * becomes a BandwidthResult in bytes. Results come back in BandwidthResultWithArray, where
 * ResultCode and Message report failures instead of thrown exceptions.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.Services;
using RalveLia.Config;

namespace SSWeb.Services
{
    /// <summary>
    /// This service is obsoleted by functions provided by Statistics.asmx
    /// </summary>
    [ WebService( Namespace="http://www.evbedex.example/ralvelia/Bandwidth.asmx" )]
    [ WebServiceBinding( ConformsTo=WsiProfiles.BasicProfile1_1 )]
    [ToolboxItem(false)]
    public class Bandwidth : System.Web.Services.WebService
    {
        /// <summary>
        /// One site's total, with Bandwidth in bytes.
        /// </summary>
        public struct BandwidthResult
        {
            public int SiteID;
            public string SiteName;
            public Int64 Bandwidth;
        }
        /// <summary>
        /// brs stays null on any failure and is an empty array when the query returns no rows.
        /// </summary>
        public struct BandwidthResultWithArray
        {
            public bool Result;
            public int ResultCode; //-1 failure general
            //-403 failure; bad authentication
            //1 success
            public string Message;
            public BandwidthResult[] brs;
        }

        /// <summary>
        /// Returns the total for every site on the given server; the SQL function's site argument
        /// is fixed at 0. An authentication failure returns -403 with the exception message before
        /// any query runs.
        /// </summary>
        [WebMethod(Description="Returns the Bandwidth for a server By Site.  (This function is obsoleted by functions in Statistics.asmx)")]
        public BandwidthResultWithArray GetForServer(string authUserName, string authPassword, int ServerID,DateTime StartDate, DateTime EndDate)
        {
            DataTable dt=new DataTable();
            ArrayList arl = new ArrayList();
            string sqlToRun = "select * from fBandwidthGrandTotalForAllSites(0, #!STARTDATE!#, #!ENDDATE!#)";

            BandwidthResultWithArray bResWArr = new BandwidthResultWithArray();
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                bResWArr.Result = false;
                bResWArr.ResultCode = -403;
                bResWArr.Message = ex.Message;
                return bResWArr;
            }

            
            // Dates are formatted by DateTimeHelper and wrapped in single quotes, making them
            // string literals in the query.
            sqlToRun=sqlToRun.Replace("#!STARTDATE!#","'"+EvbeDex.Common.DateTimeHelper.ToString(StartDate)+"'");
            sqlToRun=sqlToRun.Replace("#!ENDDATE!#","'"+EvbeDex.Common.DateTimeHelper.ToString(EndDate)+"'");
            try
            {
                // The query runs against this server's IP address, so ServerID decides where the
                // data comes from.
                ConfigServer cserver = ConfigServer.GetOne(ServerID);
                dt = SSWeb.HelperClasses.ServiceCommunication.ExecuteQuery(cserver.IP, sqlToRun).TableData;
                foreach (DataRow dr in dt.Rows)
                {
                    BandwidthResult tempBR = new BandwidthResult();
                    tempBR.SiteID = Convert.ToInt32(dr["SiteID"]);
                    tempBR.SiteName = dr["SiteName"].ToString();
                    // RawBandwidth comes in KB; the result is in bytes.
                    tempBR.Bandwidth = (long)Math.Round(Convert.ToDouble(dr["RawBandwidth"]) * 1024);
                    arl.Add(tempBR);
                }
                
                bResWArr.brs = (BandwidthResult[])arl.ToArray(typeof(BandwidthResult));
                bResWArr.Message = string.Empty;
                bResWArr.Result = true;
                bResWArr.ResultCode = 1;
                return bResWArr;
            }
            catch(Exception ex)
            {
                // Unlike GetForSite, the message carries ex.ToString(), including the stack trace.
                bResWArr.Message = "An error occurred while processing the bandwidth. " + ex.ToString();
                bResWArr.Result = false;
                bResWArr.ResultCode = -1;
                return bResWArr;
            }
        }

        /// <summary>
        /// Returns one site's totals from the server given by ServerID. SiteID is put into the
        /// query as a plain number.
        /// </summary>
        [WebMethod(Description="Returns all bandwidth for a site.  (This function is obsoleted by functions in Statistics.asmx)")]
        public BandwidthResultWithArray GetForSite(string authUserName, string authPassword, int SiteID,DateTime StartDate, DateTime EndDate, int ServerID)
        {
            System.Data.DataTable dt;
            BandwidthResultWithArray bResWArr = new BandwidthResultWithArray();
            System.Collections.ArrayList arl = new System.Collections.ArrayList();

            string sqlToRun="select * from fBandwidthGrandTotalForSite(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#)";
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                bResWArr.Result = false;
                bResWArr.ResultCode = -403;
                bResWArr.Message = ex.Message;
                return bResWArr;
            }

            sqlToRun=sqlToRun.Replace("#!SITEID!#",SiteID.ToString());
            sqlToRun=sqlToRun.Replace("#!STARTDATE!#","'"+EvbeDex.Common.DateTimeHelper.ToString(StartDate)+"'");
            sqlToRun=sqlToRun.Replace("#!ENDDATE!#","'"+EvbeDex.Common.DateTimeHelper.ToString(EndDate)+"'");
            try
            {
                ConfigServer cserver = ConfigServer.GetOne(ServerID);
                // This method calls ExecuteQueryWithCache, whereas GetForServer calls
                // ExecuteQuery.
                dt = SSWeb.HelperClasses.ServiceCommunication.ExecuteQueryWithCache(cserver.IP, sqlToRun).TableData;
                foreach(DataRow dr in dt.Rows)
                {
                    BandwidthResult tempBR = new BandwidthResult();
                    // Rounding happens before the cast: a RawBandwidth of 1.5 becomes 1536 bytes,
                    // and 0.0004 (0.4096 after multiplying) becomes 0.
                    tempBR.Bandwidth = (long)Math.Round(Convert.ToDouble(dr["RawBandwidth"]) * 1024);
                    tempBR.SiteID = Convert.ToInt32(dr["SiteID"]);
                    tempBR.SiteName = Convert.ToString(dr["SiteName"]);
                    arl.Add(tempBR);
                }
                bResWArr.brs = (BandwidthResult[])arl.ToArray(typeof(BandwidthResult));
                bResWArr.Message = string.Empty;
                bResWArr.Result = true;
                bResWArr.ResultCode = 1;
                return bResWArr;
            }
            catch(Exception ex)
            {
                // Only the exception message is returned here, without the stack trace.
                bResWArr.Message = "An error occurred while processing the bandwidth. " + ex.Message;
                bResWArr.Result = false;
                bResWArr.ResultCode = -1;
                return bResWArr;
            }
        }


    }
}
