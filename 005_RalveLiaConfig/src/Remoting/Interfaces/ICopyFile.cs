using System;

namespace RalveLia.Config.Remoting.Interfaces {
	/// <summary>
	/// Copies a site's files from one service to another when the site moves
	/// (tcp://host:50003/CopyFile).
	/// </summary>
	public interface ICopyFile {
		void SaveFileTo(string authentication, string filename, DateTime creationDate, DateTime lastWriteDate, byte[] fileData);
		void SendFileTo(string serverIP, string localFilename, string remoteFilename);
	}
}
