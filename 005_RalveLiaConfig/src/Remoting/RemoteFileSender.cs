using System;
using System.IO;

namespace RalveLia.Config.FileManagement {
	/// <summary>
	/// A file on the service's machine, read by the web UI over remoting in chunks (see
	/// RalveLia.Config.Remoting.RemoteStream).
	/// </summary>
	public class RemoteFileSender : MarshalByRefObject {
		private readonly string path;

		public RemoteFileSender(string path) {
			this.path=path;
		}

		public string FileName {
			get { return Path.GetFileName(path); }
		}

		public long TotalSize {
			get { return new FileInfo(path).Length; }
		}

		/// <summary>
		/// Up to count bytes from offset; fewer, or none, at the end of the file.
		/// </summary>
		public byte[] ReadChunk(long offset, int count) {
			using(FileStream fs=new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)) {
				fs.Seek(offset, SeekOrigin.Begin);
				byte[] buffer=new byte[count];
				int read=0, n;
				while(read<count && (n=fs.Read(buffer, read, count-read))>0) {
					read+=n;
				}
				if(read<count) {
					Array.Resize(ref buffer, read);
				}
				return buffer;
			}
		}
	}
}
