/*
 * Forwards query requests from web service callers to a query service on a configuration server
 * over .NET Remoting. Each method checks the caller with ServiceFunctions.Authenticate and throws
 * UnauthorizedAccessException on failure. It then builds a tcp URI on port 50003 with path SSQuery
 * from a ConfigServer's IP, and gets an IQuery proxy through Activator.GetObject. The two listing
 * methods always use the server with the lowest ID. ExecuteQuery also requires the configured
 * authorization code, turns KEY=VALUE strings into a JSON object, picks the server from a ServerID
 * pair (default 1) and deserializes the returned JSON into a QueryResult.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Services;
using EvbeDex.Common.Attributes;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using Newtonsoft.Json;

namespace SSWeb.Services
{
    /// <summary>
    /// Query web service
    /// </summary>
    [WebService(Namespace = "http://vendor.example/stats/query/", Description = @"This web service contains methods that allows arbitrary data queries to be run against a RalveLia site.  
Because of the nature of these queries, the operation of this web service is subject to continual change.  Systems should not depend on the results of this function being the same from version to version.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class Query : WebService
    {
        /// <summary>
        /// Returns a list of available queries
        /// </summary>
        /// <param name="authUserName">Authentication User Name</param>
        /// <param name="authPassword">Authentication Password</param>
        /// <returns></returns>
        [WebMethod(Description = @"Returns the available queries in RalveLia.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        public List<string> AvailableQueries(string authUserName, string authPassword)
        {
            // Unlike the methods in ProductInfo, these methods report a failed authentication by
            // throwing, so the caller gets a SOAP fault rather than a result object.
            if (!ServiceFunctions.Authenticate(authUserName, authPassword))
                throw new UnauthorizedAccessException("Authentication failure.  authUserName and authPassword must match settings");

            // The configured server with the lowest ID is used, so IDs 3 and 1 give server 1.
            // First throws InvalidOperationException when no server is configured.
            var configServer = ConfigServer.GetAll().OrderBy(p => p.ID).First();
            var serverUri = string.Format("tcp://{0}:50003/SSQuery", configServer.IP);
            //create a new instance of the remote object 
            //and call the methods as with any other local instance
            var query = (IQuery)Activator.GetObject(typeof(IQuery), serverUri);
            // GetObject only builds a proxy. The remote call, and any connection failure, happens
            // here when the method is invoked.
            return query.GetAvailableQueries();
        }

        /// <summary>
        /// Returns a list of available queries with corresponding inputs
        /// </summary>
        /// <param name="authUserName">Authentication User Name</param>
        /// <param name="authPassword">Authentication Password</param>
        /// <returns></returns>
        [WebMethod(Description = @"Returns the available queries with corresponding inputs in RalveLia.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        public List<AvailableQueryResult> AvailableQueriesWithInputs(string authUserName, string authPassword)
        {
            if (!ServiceFunctions.Authenticate(authUserName, authPassword))
                throw new UnauthorizedAccessException("Authentication failure.  authUserName and authPassword must match settings");

            // Server selection works the same way as in AvailableQueries: the lowest ID wins.
            var configServer = ConfigServer.GetAll().OrderBy(p => p.ID).First();
            var serverUri = string.Format("tcp://{0}:50003/SSQuery", configServer.IP);
            //create a new instance of the remote object 
            //and call the methods as with any other local instance
            var query = (IQuery)Activator.GetObject(typeof(IQuery), serverUri);
            // The list comes straight from the remote query service, with no filtering here.
            return query.GetAvailableQueriesWithInputs();
        }

        /// <summary>
        /// Executes a query and returns the serialized json response in a string
        /// </summary>
        /// <returns>Json response as a string</returns>
        [WebMethod(Description = @"Returns the results of a query for a site.  In order for this function to work, you must manually add a unique authorization code into the AuthorizationCode element of the App_Data\Config\AppConfig.xml file.  This code must be at least 10 alphanumeric characters long.  For the highest security, it is recommended that this be a GUID.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("authorizationCode", @"The unique authorization code that you set in AppConfig.xml as explained above")]
        [WebMethodInput("queryName", "The name of the query that will be ran.  A full list of queries available can be found by calling the \"AvailableQueries\" web service")]
        [WebMethodInput("keyValuePairs", @"The QueryInputs to be used in a KEY=VALUE pair. Also include a 'ServerID' key with the value of the server")]
        public QueryResult ExecuteQuery(string authUserName, string authPassword, string authorizationCode, string queryName, string[] keyValuePairs)
        {
            // The code length is checked before the credentials, so a configured code shorter than
            // 10 characters makes every call fail, whatever the caller sends.
            var apiCode = AppConfigFile.Settings.WebServiceAuthorizationCode;
            if (apiCode.Length < 10) throw new Exception("SSWeb.AuthorizationCode in config\\AppConfig.xml file must be set and must be >= 10 characters long in order to use this web service.");

            // The authorization code and the user credentials must both match. Either mismatch
            // throws the same exception.
            if (authorizationCode != apiCode || !ServiceFunctions.Authenticate(authUserName, authPassword))
                throw new UnauthorizedAccessException("Authentication failure.  authUserName, authPassword, and AuthorizationCode must match settings");

            var args = new StringBuilder();
            // If no ServerID pair is given, the query runs on server 1. If several are given, the
            // last one wins.
            int serverID = 1;//Default to server ID 1

            // The JSON object is built by hand, one entry per pair, and each entry is followed by
            // a comma.
            args.Append("{");
            foreach (string kvString in keyValuePairs)
            {
                var keyValuePair = kvString.SplitAndTrim('=');
                string key = keyValuePair[0], value = keyValuePair[1];
                // ServerID only selects the target server and is not passed to the query.
                // int.Parse throws FormatException when its value is not an integer.
                if (key == "ServerID")
                    serverID = int.Parse(value);
                else if (key=="SiteID")
                {
                    // SiteID is written as an unquoted JSON number after int.Parse, so "SiteID=5"
                    // appends "SiteID":5, and a non-numeric value throws.
                    args.Append("\"");
                    args.Append(key);
                    args.Append("\":");
                    args.Append(int.Parse(value));
                    args.Append(",");
                }
                else
                {
                    // Every other pair becomes a quoted, escaped JSON string through
                    // JsonConvert.ToString, so the key Name with the value a"b appends
                    // "Name":"a\"b",.
                    args.Append(JsonConvert.ToString(key));
                    args.Append(":");
                    args.Append(JsonConvert.ToString(value));
                    args.Append(",");
                }
            }
            args.Append("}");

            var inputJson = args.ToString();
            // Unlike the listing methods, the server here is looked up by the ID taken from the
            // pairs, not chosen by lowest ID.
            var configServer = ConfigServer.GetOne(serverID);
            var serverUri = string.Format("tcp://{0}:50003/SSQuery", configServer.IP);
            //create a new instance of the remote object 
            //and call the methods as with any other local instance
            var query = (IQuery)Activator.GetObject(typeof(IQuery), serverUri);
            // ExecuteAndWait receives the query name and the built JSON text and returns the
            // result as a JSON string.
            var resultJson = query.ExecuteAndWait(queryName, inputJson);

            // The returned JSON is deserialized into a QueryResult, which is returned to the
            // caller.
            return JsonConvert.DeserializeObject<QueryResult>(resultJson);
        }
    }
}
