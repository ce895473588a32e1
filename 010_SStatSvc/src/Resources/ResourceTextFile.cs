/*
 * Loads named text files, preferring a copy in the assembly's directory so it can override the
 * built-in one, and otherwise reading the embedded resource "SStatSvc.Resources." plus the
 * filename. It also opens resource streams directly and reports the disk copy's modification time.
 */
#region Using Directives
using System;
using System.IO;
using System.Reflection;
#endregion

namespace SStatSvc.Resources
{
	public class ResourceTextFile
	{
		protected ResourceTextFile()
		{
		}

		public static string Load(string filename, bool allowDiskOverride)
		{
			StreamReader reader=null;
			Stream resourceStream=null;
			string text="";
								
			// try to load the file from the disk.  This enables the user to override the metrics file,
			// mime file, etc.
			string fullPath=Path.Combine(SStatSvc.Utility.Constants.AssemblyDirectory, filename);
			try
			{
				if(File.Exists(fullPath))
				{
					reader=new StreamReader(fullPath);
					text=reader.ReadToEnd();
					// Text is trimmed, so a whitespace-only disk file counts as missing and the
					// embedded resource is used instead.
					text=text.Trim();
				}
			}
			catch(Exception)
			{
				// A disk read error is only logged, and loading falls through to the embedded
				// resource.
				SStatSvc.Utility.Log.Trace("WARNING: Could not load "+filename+".  Using internal definitions instead.");
			}
			finally
			{
				if(reader!=null)
				{
					reader.Close();
					reader=null;
				}
			}
				
			// if it was not there, get it from the resources
			if(text==null || text.Length==0)
			{
				try
				{
					// A missing resource gives a null stream, and the StreamReader constructor
					// then throws ArgumentNullException, which escapes this method.
					resourceStream=Assembly.GetExecutingAssembly().GetManifestResourceStream("SStatSvc.Resources."+filename);
					reader=new StreamReader(resourceStream);
					text=reader.ReadToEnd();
					text=text.Trim();
				}
				finally
				{
					if(reader!=null) reader.Close();
					if(resourceStream!=null) resourceStream.Close();
				}
			}

			// see if we got it
			if(text==null || text.Length==0)
			{
				// Reached when both sources are empty after trimming.
				throw new Exception("Could not load "+filename+" from file or from resources.");
			}

			return text;
		}

		/// <summary>
		/// Returns null when no such resource exists; the caller owns and must close the stream.
		/// </summary>
		public static Stream GetResourceStream(string filename)
		{
			return Assembly.GetExecutingAssembly().GetManifestResourceStream("SStatSvc.Resources."+filename);
		}

		/// <summary>
		/// Without a disk copy, returns one fixed constant date, so callers comparing times see the
		/// embedded version as unchanged.
		/// </summary>
		public static DateTime LastWriteTime(string filename)
		{
			string fullPath=Path.Combine(SStatSvc.Utility.Constants.AssemblyDirectory, filename);
			if(File.Exists(fullPath))
			{
				return File.GetLastWriteTime(fullPath);
			}
			else
			{
				return new DateTime(2003, 12, 3);
			}
		}

	}
}
