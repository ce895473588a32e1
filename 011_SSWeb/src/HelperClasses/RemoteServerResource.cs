using System;
using System.Collections.Generic;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using System.Runtime.Remoting.Channels;
using System.Collections;
using EvbeDex.Common.IO.Logging;

namespace SSWeb.HelperClasses
{
    public static class QueryHelperFunctions
    {
        /// <summary> Gets the service operations object </summary>
        /// <param name="serverIp"> The server IP </param>
        /// <param name="timeoutMs"> The timeout (in ms) - Defaults to the RalveLia query timeout </param>
        /// <returns> The service operations object </returns>
        public static IServiceOperations GetServerOperationsObject(string serverIp, int timeoutMs = -1)
        {
            // The service is reached over .NET Remoting TCP on fixed port 50003.
            string url = string.Format("tcp://{0}:50003/ServiceOperations", serverIp);
            IServiceOperations obj = (IServiceOperations) Activator.GetObject(typeof (IServiceOperations), url);
            IDictionary channelSinkProperties = ChannelServices.GetChannelSinkProperties(obj);
            if (channelSinkProperties != null)
            {
                // A timeout of -1 means use the configured query timeout, given in seconds, so 30
                // becomes 30000 ms.
                // Mono's channel sink properties are read-only; its channel's own timeout applies there.
                try { channelSinkProperties["timeout"] = timeoutMs == -1 ? XmlAppSettings.QueryTimeoutSeconds*1000 : timeoutMs; } catch (NotSupportedException) { }
            }
            return obj;
        }
    }

    /// <summary> Summary description for RemoteServerResource. </summary>
    public class RemoteServerResource
    {
        public string FullPath = "";
        public string Name = "";

        public RemoteServerResource()
        {
        }

        /// <summary>
        /// Returns only folders, one per case-insensitive name, or null when the server is inactive
        /// or any step throws.
        /// </summary>
        public static RemoteServerResource[] GetDirectoryElements(int serverId, string parentPath)
        {
            var server = ConfigServer.GetOne(serverId);
            var list = new List<RemoteServerResource>();
            var dictionary = new Dictionary<string, int>();
            try
            {
                if (!ServiceCheck.IsServerActive(server.ID))
                    return null;
                // Spaces are sent as '?' before the path goes to the remote service.
                string directory = parentPath.Replace(" ", "?");
                IServiceOperations serverOperationsObject = QueryHelperFunctions.GetServerOperationsObject(server.IP);

                List<RalveLia.Config.Remoting.POCO.DirectoryFileInfo> directoryFileInfos;
                // The remote call runs inside a RemotingTracker scope that is disposed once it
                // returns.
                using (new RemotingTracker())
                {
                    directoryFileInfos = serverOperationsObject.GetFilesAndFolders(server.ServiceKey, directory);
                }

                foreach (var directoryFileInfo in directoryFileInfos)
                {
                    var fullPath = directoryFileInfo.FullName;
                    var name = directoryFileInfo.Name;
                    // The name is recorded before the folder and dot checks, so a file or dot
                    // entry still blocks a later folder whose name differs only in case.
                    if (!dictionary.ContainsKey(name.ToLowerInvariant()))
                    {
                        dictionary[name.ToLowerInvariant()] = 1;
                        // The ".", ".." and "..." entries are skipped so the picker cannot move
                        // outside the listed folder through them.
                        if (!(name == "." || name == ".." || name == "...") && directoryFileInfo.IsFolder)
                        {
                            list.Add(new RemoteServerDirectory {Name = name, FullPath = fullPath});
                        }
                    }
                }

                return list.ToArray();
            }
            catch
            {
                return null;
            }
        }

        public virtual string GetImageFile()
        {
            return "file.gif";
        }
    }
}
