using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using EvbeDex.Common.Logging;

namespace RalveLia.Config.Utility.Logging {
	/// <summary>
	/// One log file; Add and AddException queue timestamped lines, Flush appends them to the file.
	/// </summary>
	public class BufferedLog {
		private readonly string fileName;
		private List<string> pending=new List<string>();
		private readonly object fileLocker=new object();

		public BufferedLog(string fileName) {
			this.fileName=fileName;
		}

		public string FilePath {
			get { return Path.Combine(Log.Folder, fileName); }
		}

		public void Add(string text) {
			Add(text, LogLevels.Normal);
		}

		public void Add(string text, LogLevels level) {
			// The time as the web UI's log viewer (Admin/frmViewLogs) reads it, e.g. [1/2/2020 3:04:05 PM].
			string line=string.Format(CultureInfo.InvariantCulture, "[{0:M/d/yyyy h:mm:ss tt}] [{1}] {2}", DateTime.Now, level, text);
			lock(pending) {
				pending.Add(line);
			}
		}

		public void AddException(Exception ex) {
			AddException(ex, LogLevels.Error);
		}

		public void AddException(Exception ex, LogLevels level) {
			Add(ex.ToString(), level);
		}

		/// <summary>
		/// Writes the queued lines; when the file cannot be written they are dropped, so logging
		/// never throws into the caller.
		/// </summary>
		public void Flush() {
			List<string> lines;
			lock(pending) {
				if(pending.Count==0) {
					return;
				}
				lines=pending;
				pending=new List<string>();
			}
			lock(fileLocker) {
				try {
					Directory.CreateDirectory(Log.Folder);
					File.AppendAllLines(FilePath, lines);
				} catch(Exception) {
				}
			}
		}
	}
}
