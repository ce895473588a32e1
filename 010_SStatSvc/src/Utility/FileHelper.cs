/*
 * Static helpers wrap file operations in retry loops that sleep between attempts and let the final
 * attempt throw. Other helpers build storage paths under a stats folder using yyyy-MM month
 * folders. CopyFileWithBackup replaces a file in stages through a .new file and an optional .old
 * backup, and checks the result as a zip or XML file. StandardHeader writes and reads a binary
 * header, and Write and Read must keep the same field order.
 */
using System;
using System.IO;
using System.Management;
using System.Threading;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;

namespace SStatSvc.Utility
{
	public class FileHelper
	{
		private FileHelper()
		{   }

		/// <summary>
		/// Queries WMI's Win32_LogicalDisk by drive letter without the colon, so "C" looks up
		/// DeviceID "C:"; FreeSpace is returned in bytes.
		/// </summary>
		public static ulong GetDiskFreeSpace(string drive) {
			string objPath=string.Format("Win32_LogicalDisk.DeviceID=\"{0}:\"",drive);
			ManagementObject disk=new ManagementObject(objPath);
			ulong retVal=(ulong)disk["FreeSpace"];
			disk.Dispose();
			return retVal;
		}

		#region Safe File Handings
		/// <summary>
		/// Makes up to 500 guarded attempts 1 ms apart, and a missing file counts as done; after
		/// those, the unguarded delete at the end lets the last error reach the caller.
		/// </summary>
		public static void SafeDeleteFile(string filename) {
			// Sometimes windows takes a second or two to free the file relocking
			for(int i=0;i<500;i++) {
				try {
					if(File.Exists(filename)) {
						File.Delete(filename);
					}
					return;
				}
				catch(Exception) { 
					Thread.Sleep(1); 
				}
			}
			File.Delete(filename);
		}

		/// <summary>
		/// Open and Append share ReadWrite so other handles can use the same file; every other mode
		/// takes an exclusive handle and first creates the parent directory. The caller owns the
		/// returned BufferedStream and must flush and dispose it.
		/// </summary>
		public static Stream SafeOpenFile(string filename,FileMode mode,FileAccess access) {
			if(mode!=FileMode.Append && mode!=FileMode.Open) {
				SafeCreateDirectory(Path.GetDirectoryName(filename));
			}

			Stream stream;
			// Only IOException, such as a sharing violation, is retried, 50 times 10 ms apart;
			// other exceptions leave at once, and the open after the loop lets the final
			// IOException through.
			for(int i=0;i<50;i++) {
				try {
					if(mode==FileMode.Append || mode==FileMode.Open) {
						stream=new BufferedStream(new FileStream(filename,mode,access,FileShare.ReadWrite));
					}
					else {
						stream=new BufferedStream(new FileStream(filename,mode,access,FileShare.None));
					}
					return stream;
				} 
				catch(IOException) {}
				Thread.Sleep(10);
			}
			if(mode==FileMode.Append || mode==FileMode.Open) {
				stream=new BufferedStream(new FileStream(filename,mode,access,FileShare.ReadWrite));
			}
			else {
				stream=new BufferedStream(new FileStream(filename,mode,access,FileShare.None));
			}
			return stream;
		}

		/// <summary>
		/// Swallows every failure, including a null path from GetDirectoryName on a root, so a
		/// directory that could not be made only shows up when the later file open fails.
		/// </summary>
		public static void SafeCreateDirectory(string path) {
			try {
				Directory.CreateDirectory(path);
			}
			catch {}
		}

		/// <summary>
		/// Sums file lengths in bytes recursively over the whole tree; a subfolder that cannot be
		/// read throws out of the whole call.
		/// </summary>
		public static long GetDirectorySize(string path) {
			long size=0;
			DirectoryInfo dir=new DirectoryInfo(path);
			foreach(FileInfo file in dir.GetFiles("*")) {
				size+=file.Length;
			}

			foreach(DirectoryInfo subDir in dir.GetDirectories("*")) {
				size+=GetDirectorySize(subDir.FullName);
			}
			return size;
		}
		#endregion



		#region Special Path Handling
		private static string GetSavePath(string statsPath,DateTime month) {
			string statPath=Path.Combine(statsPath,month.ToString("yyyy-MM"));
			return statPath;
		}

		/// <summary>
		/// Unlike the ByMonth and ByDay builders this one creates statsPath; "hits" gives
		/// statsPath\hits.statdat when isStatFile is true and hits.logdat when it is false.
		/// </summary>
		public static string GetSaveFile(string filename,string statsPath,bool isStatFile) {
			string ext;
			if(isStatFile) {
				ext="statdat";
			}
			else {
				ext="logdat";
			}
			SafeCreateDirectory(statsPath);
			return Path.Combine(statsPath,filename+"."+ext);
		}

		/// <summary>
		/// Only builds the path and does not create the month folder; SafeOpenFile creates it for
		/// modes other than Open and Append.
		/// </summary>
		public static string GetSaveFileByMonth(string filename,string statsPath,DateTime month,bool isStatFile) {			
			string statFile;
			if(isStatFile) {
				// "hits" in March 2024 gives stats/2024-03/hits.stat.
				statFile=Path.Combine(statsPath,month.ToString("yyyy-MM"),filename+".stat");
			}
			else {
				statFile=Path.Combine(statsPath,month.ToString("yyyy-MM"),filename+".dat");
			}
			
			return statFile;
		}

		/// <summary>
		/// Uses the same month folder as GetSaveFileByMonth and appends the two-digit day to the
		/// name, so "hits" on the fifth of a month gives hits-05.stat or hits-05.dat.
		/// </summary>
		public static string GetSaveFileByDay(string filename,string statsPath,DateTime day,bool isStatFile) {			
			string statFile;
			if(isStatFile) {
				statFile=Path.Combine(statsPath,day.ToString("yyyy-MM"),String.Format("{0}-{1:dd}.stat",filename,day));
			}
			else {
				statFile=Path.Combine(statsPath,day.ToString("yyyy-MM"),String.Format("{0}-{1:dd}.dat",filename,day));
			}
			
			return statFile;
		}
		#endregion
		
		#region Move and Copy
		/// <summary>
		/// The destination is deleted first because File.Move will not overwrite it. On any failure
		/// the method waits 50 ms and copies with overwrite instead, which leaves the source in
		/// place; a failing copy throws to the caller.
		/// </summary>
		public static void SaferMove(string source,string dest) {
			try {
				if(File.Exists(dest)) File.Delete(dest);
				File.Move(source,dest);
			} 
			catch(Exception) {
				Thread.Sleep(50);
				File.Copy(source,dest,true);
			}
		}
		public static void SaferCopy(string source,string dest) {
			if(File.Exists(dest)) File.Delete(dest);
			File.Copy(source,dest,true);
		}
		#endregion

		#region Backed up File Handling
		public enum CopyFileValidation {None=0,Zip=1,Xml=2};
		/// <summary>
		/// Zip opens the archive, which reads its directory, and Xml parses the whole document; any
		/// exception means invalid. None does no check and returns true, even for a missing file.
		/// </summary>
		public static bool IsValidFile(string filename,CopyFileValidation validation) {
			try {
				if(validation==CopyFileValidation.Zip) {
					ZipFile zFile=new ZipFile(FileHelper.SafeOpenFile(filename,FileMode.Open,FileAccess.Read));
					zFile.Close();
				}
				else if(validation==CopyFileValidation.Xml) {
					XmlDocument doc=new XmlDocument();
					doc.Load(filename);
					// Opens it for validation
				}
				return true;
			}
			catch(Exception) {
				return false;
			}
		}

		// Copy a file, much slower as it creates an backup, writes to an alt file, and deletes all unused ".old" and ".new" files
		public static void CopyFileWithBackup(string filenameSource,string filenameDest,CopyFileValidation Verification,bool createBackup) {
			// The source is moved rather than copied, so after success it is normally gone, unless
			// SaferMove had to fall back to a copy.
			if(!File.Exists(filenameSource)) return;  // Can't copy nonexistant file!

			// Ensure directory is ahead of time
			if(!Directory.Exists(Path.GetDirectoryName(filenameDest))) Directory.CreateDirectory(Path.GetDirectoryName(filenameDest));

			// Move to write file, and check to see it's verifiable
			int tries=0;
			// Makes up to 10 tries 200 ms apart and rethrows the tenth failure; a retry skips the
			// move once the source is gone and only re-checks the .new file.
			while(true) {
				try {
					tries++;
					if(File.Exists(filenameSource)) FileHelper.SaferMove(filenameSource,filenameDest+".new");
					if(!FileHelper.IsValidFile(filenameDest+".new",Verification)) {
						throw new Exception(filenameDest+".new could not be written correctly");
					}
					break;
				}
				catch(Exception error) {
					Log.Trace(error);
					if(tries>=10) throw error;
					Thread.Sleep(200);
				}
			}

			// Move destination to old (ignore failed file move)
			if(createBackup && File.Exists(filenameDest)) {
				// A failed backup move is only logged, and the replace below still goes ahead.
				try {
					FileHelper.SaferMove(filenameDest,filenameDest+".old");
				}
				catch(Exception e) {
					Log.Trace(e);
				}
			}

			// Move to final resting place, destroying destination in the process
			tries=0;
			while(true) {
				try {
					tries++;
					// With a backup, .new is copied and so stays beside the destination; without
					// one it is moved. Either way the destination is validated and retried like
					// the first loop.
					if(createBackup) {
						// Copy to new file next to current, thus safer
						FileHelper.SaferCopy(filenameDest+".new",filenameDest);
					}
					else {
						// Move to new file, thus faster
						if(File.Exists(filenameDest+".new")) FileHelper.SaferMove(filenameDest+".new",filenameDest);
					}

					if(!FileHelper.IsValidFile(filenameDest,Verification)) {
						throw new Exception(filenameDest+" could not be written correctly");
					}
					break;
				}
				catch(Exception error) {
					Log.Trace(error);
					if(tries>=10) throw error;
					Thread.Sleep(200);
				}
			}

			// Delete backup and incoming
			try {
				// Cleanup runs only without a backup; with createBackup both .old and .new stay on
				// disk, and errors here are ignored.
				if(!createBackup) {
					if(File.Exists(filenameDest+".old")) File.Delete(filenameDest+".old");
					if(File.Exists(filenameDest+".new")) File.Delete(filenameDest+".new");
				}
			}
			catch(Exception) {}
			return;
		}
		#endregion
	}

	#region Standards
	public partial class StandardHeader {
		// File Header
		public string FileType;
		public int Version;
		public DateTime DateStart;
		public DateTime DateEnd;
		public byte[] ReservedData;   // Leave defined at the end
		/// <summary>
		/// Read fills this from the value Write stores as Length, which marks where the data starts
		/// after the header; Write ignores this field.
		/// </summary>
		public int DataOffset;

		/// <summary>
		/// Written in place of any earlier date, because ToFileTime throws for dates before 1601
		/// and so DateTime.MinValue cannot be written directly.
		/// </summary>
		private DateTime DateAbsMin=new DateTime(1970,1,1);

		/// <summary>
		/// Counts one byte per FileType char plus a one-byte length prefix, then 4 for Version, 8
		/// and 8 for the dates, 4 for this value and 32 reserved; "STAT" gives 4+1+4+8+8+4+32=61.
		/// </summary>
		public int Length { get {
			return FileType.Length+1+4+8+8+4+32;
		}}

		/// <summary>
		/// ReservedData must hold at least 32 bytes, or Array.Clear throws.
		/// </summary>
		public void Clear() {
			Array.Clear(this.ReservedData,0,32);
			DateStart=DateTime.MinValue;
			DateEnd=DateTime.MinValue;
		}

		/// <summary>
		/// Clamps the dates on the object itself, then writes in the order Read expects;
		/// ReservedData is written whole, so it must be exactly 32 bytes for Read to stay aligned.
		/// </summary>
		public void Write(BinaryWriter writer) {
			if(DateStart<DateAbsMin) DateStart=DateAbsMin;
			if(DateEnd<DateAbsMin) DateEnd=DateAbsMin;

			writer.Write(FileType);
			writer.Write(Version);
			writer.Write(DateStart.ToFileTime());
			writer.Write(DateEnd.ToFileTime());
			writer.Write(Length);
			writer.Write(ReservedData);
		}

		/// <summary>
		/// Maps the 1970 floor back to MinValue so a cleared header round-trips; a real date at
		/// exactly that moment also comes back as MinValue.
		/// </summary>
		public void Read(BinaryReader reader) {
			FileType=reader.ReadString();
			Version=reader.ReadInt32();
			DateStart=DateTime.FromFileTime(reader.ReadInt64());
			DateEnd=DateTime.FromFileTime(reader.ReadInt64());
			DataOffset=reader.ReadInt32();
			ReservedData=reader.ReadBytes(32);

			if(DateStart==DateAbsMin) DateStart=DateTime.MinValue;
			if(DateEnd==DateAbsMin) DateEnd=DateTime.MinValue;
		}
	}
	#endregion
}
