/*
 * Reports whether a service server is running and accepts its authorization code, as Ok,
 * NotAuthorized or Stopped. IsLocalServiceAuthorized picks the configured server with ID 1, or
 * else the first server, and keeps its answer in static fields shared by all callers in the
 * process, so repeated calls within a second reuse it. IsServiceAuthorized runs the same check for
 * a given server without caching.
 */
using System;
using System.Linq;
using RalveLia.Config;

namespace SSWeb.HelperClasses
{
    public class DetectMrsNotAuthorized
    {

        /// <summary>
        /// Stopped until the first check; the cached answer is returned while LastCheck is less
        /// than a second old.
        /// </summary>
        private static ServerState LastResult = ServerState.Stopped;
        private static DateTime? LastCheck = null;

        public static ServerState IsLocalServiceAuthorized() {
            
            TimeSpan waitFor = TimeSpan.FromSeconds(1);

            //limit how often we check here.  once a second
            if (LastCheck.HasValue)
            {
                if (DateTime.UtcNow - LastCheck.Value < waitFor)
                {
                    return LastResult;
                }
            }

            ServerState isAuthorized = ServerState.Stopped;
            try
            {
                // With no servers configured, server stays null and the exception that follows is
                // caught, so the result is Stopped.
                ConfigServer[] servers = AppConfigFile.GetAllServers();
                ConfigServer server = (from s in servers where s.ID == 1 select s).FirstOrDefault();
                if (server == null)
                    server = (from s in servers select s).FirstOrDefault();

                // An inactive server counts as NotAuthorized, while any exception, such as a
                // failed metrics call, leaves Stopped.
                if (ServiceCheck.IsServerActive(server.ID))
                {
                    RalveLia.Config.Remoting.POCO.ServerMetrics met = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1).GetServerMetrics(server.ServiceKey);
                    
                    if (met.MrsAuthorizationCodeOk)
                    {
                        isAuthorized = ServerState.Ok;
                    }
                    else
                    {
                        isAuthorized = ServerState.NotAuthorized;
                    }                    
                }
                else
                {
                    isAuthorized = ServerState.NotAuthorized;
                }
            }
            catch (Exception)
            {
                
            }

            // The outcome is cached even when it is Stopped after an error, so calls during the
            // next second get the same answer.
            LastResult = isAuthorized;
            LastCheck = DateTime.UtcNow;

            return LastResult;
        }

        public static ServerState IsServiceAuthorized(ConfigServer server)
        {

            ServerState isAuthorized = ServerState.Stopped;
            try
            {
                
                if (ServiceCheck.IsServerActive(server.ID))
                {
                    RalveLia.Config.Remoting.POCO.ServerMetrics met = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1).GetServerMetrics(server.ServiceKey);

                    if (met.MrsAuthorizationCodeOk)
                    {
                        isAuthorized = ServerState.Ok;
                    }
                    else
                    {
                        isAuthorized = ServerState.NotAuthorized;
                    }
                }
                else
                {
                    isAuthorized = ServerState.NotAuthorized;
                }
            }
            catch (Exception)
            {

            }

            return isAuthorized;
        }

        public enum ServerState
        {
            Ok,Stopped,NotAuthorized
        }
    }
}
