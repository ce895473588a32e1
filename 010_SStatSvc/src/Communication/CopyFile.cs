using System;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Collections;
using SStatSvc;
using SStatSvc.Config;
using SStatSvc.Utility;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;

namespace SStatSvc.Communication
{
	public class CopyFile : MarshalByRefObject, ICopyFile
	{
		public CopyFile() { }

		public void SaveFileTo( string authentication, string filename , DateTime creationDate, DateTime lastWriteDate, byte[] fileData )
		{
			Log.Trace("CopyFile.SaveFileTo(" + filename + ") - " + fileData.Length.ToString() + " bytes",10);
			try
			{

				CryptographyHelper ch = new CryptographyHelper(0);
				ch.SetKey(creationDate.ToString("MMddyyyy") + " COPY_KEY_PLACEHOLDER");
				string authenticationOriginal = ch.DecodeFromBase64(authentication);
				if(!authenticationOriginal.Equals(filename))
				{
					throw new Exception("Unauthorized to copy " + filename);
				}
				// A move sends a site's files into <SmarterLogPath>/WebLogs/<SiteID>; nothing else is written.
				filename = Path.GetFullPath(filename);
				string[] folders = filename.Split(Path.DirectorySeparatorChar);
				int webLogs = Array.LastIndexOf(folders, "WebLogs"), siteID;
				if (webLogs < 0 || webLogs + 2 >= folders.Length || !int.TryParse(folders[webLogs + 1], out siteID))
					throw new Exception("Unauthorized to copy " + filename);

				Directory.CreateDirectory(Path.GetDirectoryName(filename));

				bool fileExists = File.Exists(filename);

				BufferedStream fileWrite = new BufferedStream(new FileStream(filename,FileMode.Create));
				fileWrite.Write(fileData,0,fileData.Length);
				fileWrite.Close();
				File.SetCreationTime(filename,creationDate);
				File.SetLastWriteTime(filename,lastWriteDate);
			}
			catch(Exception ex)
			{
				Log.Trace(ex);
				throw ex;
			}
		}

		public void SendFileTo(string serverIP, string localFilename, string remoteFilename)
		{
			Log.Trace("CopyFile.SendFileTo(" + serverIP + ":" + remoteFilename + ")",10);
			CryptographyHelper ch;
			FileInfo fi = new FileInfo(localFilename);
			DateTime creationDate = fi.CreationTime;
			DateTime lastWriteDate = fi.LastWriteTime;
			ch = new CryptographyHelper(0);
			ch.SetKey(creationDate.ToString("MMddyyyy") + " COPY_KEY_PLACEHOLDER");
			string authentication = ch.EncodeToBase64(remoteFilename);		// Save the full file path and name in the authentication key, which gets sent to the remote server as well.  The remote server decodes it and compares it to the request.

			BufferedStream fileRead;
			byte[] fileData = new byte[fi.Length];
			fileRead = new BufferedStream(new FileStream(localFilename, FileMode.Open, FileAccess.Read));
			fileRead.Read(fileData,0,(int)fi.Length);		// Read it _all_ into fileData.  There is a message size limit... may have to break up big files later.
			fileRead.Close();
			try
			{
				ICopyFile MyRemotedObject;
				string remoteObject = String.Format("tcp://{0}:50003/CopyFile",serverIP);
				MyRemotedObject=(ICopyFile)Activator.GetObject(
					typeof(ICopyFile), 
					remoteObject);
				IDictionary dict = ChannelServices.GetChannelSinkProperties(MyRemotedObject);
				try { dict["timeout"] = 900000; } catch (NotSupportedException) { } // Mono's channel sink properties are read-only

				// Remote the data to the service
				MyRemotedObject.SaveFileTo(authentication, remoteFilename, creationDate, lastWriteDate, fileData);
			}
			catch(Exception ex)
			{
				Log.Trace(ex);
				throw new Exception("There was a problem copying the file " + remoteFilename + " to " + serverIP + " - Remote Exception [" + ex.ToString() + "]");
			}
		}
	}
}
