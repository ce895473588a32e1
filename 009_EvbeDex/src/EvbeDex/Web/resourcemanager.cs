#region Using

using System;
using System.IO;
using System.Collections;
using System.Collections.Specialized;
using System.Xml;
using System.Threading;
using System.Text;
using System.Diagnostics;
using System.Globalization;
using System.Web;
using System.Reflection;
using System.Resources;
using EvbeDex.Web;
#endregion Using

namespace EvbeDex.Common
{
	/// <summary>
	///  Adds functionality to .NET's ResourceManager
	/// </summary>
	public class ResourceManager : IDisposable
	{
		static ReaderWriterLock rwl = new ReaderWriterLock();
		static Hashtable htLog = CollectionsUtil.CreateCaseInsensitiveHashtable();
		static Hashtable htLogHitAll = CollectionsUtil.CreateCaseInsensitiveHashtable();
		static Hashtable htLogMiss = CollectionsUtil.CreateCaseInsensitiveHashtable();

		#region Logging Routines - Keep for debugging

		/// <summary>
		/// Log resources as they are requested
		/// </summary>
		/// <param name="id">The key requested for translation</param>
		private static void LogResourceHit(string id)
		{
			// Checked outside the lock so repeat keys skip the lock and the file rewrite; only a
			// new key rewrites the whole sorted file.
			if (htLog[id] == null)
			{
				lock (htLog.SyncRoot)
				{
					htLog[id] = true;
					string[] keys = new string[htLog.Count];
					htLog.Keys.CopyTo(keys, 0);
					Array.Sort(keys);

					StreamWriter sw = null;
					try
					{
						// The file is overwritten each time, so it lists only the keys requested
						// since this process started.
						sw = new StreamWriter(WebPath.PhysicalAppPath + Path.Combine("Skins", "_languages", "KeysRequestedSession.txt"), false, Encoding.UTF8);
						foreach (string s in keys)
							sw.WriteLine("{0}", s);
					}
					catch
					{ }
					finally
					{
						if (sw != null) sw.Close();
					}
				}
			}
		}


		/// <summary>
		/// Log resources as they are requested
		/// </summary>
		/// <param name="id">The key requested for translation</param>
		private static void LogResourceHitAll(string id)
		{
			if (htLogHitAll[id] == null)
			{
				lock (htLogHitAll.SyncRoot)
				{

					// load from file the first time
					if (htLogHitAll.Count == 0)
					{
						StreamReader isr = null;
						try
						{
							string line;
							isr = new StreamReader(WebPath.PhysicalAppPath + Path.Combine("Skins", "_languages", "KeysRequested.txt"));
							while ((line = isr.ReadLine()) != null)
								htLogHitAll[line] = true;
						}
						catch
						{ }
						finally
						{
							if (isr != null) isr.Close();
						}
					}

					// add to hashtable and save
					htLogHitAll[id] = true;
					string[] keys = new string[htLogHitAll.Count];
					htLogHitAll.Keys.CopyTo(keys, 0);
					Array.Sort(keys);

					StreamWriter sw = null;
					try
					{
						sw = new StreamWriter(WebPath.PhysicalAppPath + Path.Combine("Skins", "_languages", "KeysRequested.txt"), false, Encoding.UTF8);
						foreach (string s in keys)
							sw.WriteLine("{0}", s);
					}
					catch
					{ }
					finally
					{
						if (sw != null) sw.Close();
					}
				}
			}
		}


		/// <summary>
		/// Log resources that are missing
		/// </summary>
		/// <param name="id">The key requested</param>
		private static void LogResourceMiss(string id)
		{
			// add the full stack
			try
			{
				StringBuilder sb = new StringBuilder(id);
				if (HttpContext.Current != null) sb.Append(" - " + HttpContext.Current.Request.Url.ToString());
				sb.Append("\r\n");
				StackTrace st = new StackTrace(true);
				if (st != null)
				{
					for (int i = 0; i < st.FrameCount; i++)
					{
						StackFrame sf = st.GetFrame(i);
						try
						{
							// Frames from this file are left out, so the recorded stack starts at
							// the caller that asked for the missing key.
							if (!sf.GetFileName().EndsWith("resourcemanager.cs"))
							{
								string shortened = sf.GetFileName();
								if (shortened.ToLower(CultureInfo.InvariantCulture).StartsWith(@"c:\inetpub\wwwroot\smweb3\")) shortened = shortened.Substring(@"c:\inetpub\wwwroot\SMWeb3\".Length);
								sb.AppendFormat("  - {0} : {1}  ({2})\r\n", shortened, sf.GetFileLineNumber(), sf.GetMethod());
							}
						}
						catch
						{ }
					}
				}
				// The logged entry becomes the key, request URL and stack together. The same key
				// reached from different pages or call paths therefore produces separate entries.
				id = sb.ToString().Trim();
			}
			catch
			{ }

			if (htLogMiss[id] == null)
			{
				lock (htLogMiss.SyncRoot)
				{
					// load from file the first time
					if (htLogMiss.Count == 0)
					{
						StreamReader isr = null;
						try
						{
							string line;
							isr = new StreamReader(WebPath.PhysicalAppPath + Path.Combine("Skins", "_languages", "KeysMissed.txt"));
							while ((line = isr.ReadLine()) != null)
								htLogMiss[line] = true;
						}
						catch
						{ }
						finally
						{
							if (isr != null) isr.Close();
						}
					}

					// add to hashtable and save
					htLogMiss[id] = true;
					string[] keys = new string[htLogMiss.Count];
					htLogMiss.Keys.CopyTo(keys, 0);
					Array.Sort(keys);

					StreamWriter sw = null;
					try
					{
						sw = new StreamWriter(WebPath.PhysicalAppPath + Path.Combine("Skins", "_languages", "KeysMissed.txt"), false, Encoding.UTF8);
						foreach (string s in keys)
							sw.WriteLine("{0}\r\n", s);
					}
					catch
					{ }
					finally
					{
						if (sw != null) sw.Close();
					}
				}
			}
		}
		#endregion Logging Routines - Keep for debugging

		/// <summary>
		/// Gets the global resource string not replacing it if it is not present
		/// </summary>
		/// <param name="id">Resource id</param>
		/// <returns>Expanded resource string</returns>
		public static string GetGlobalResourceStringNoReplaceIfNotPresent(string id)
		{
			string resource = MRM.GetString(id);
			// "-NONE-" marks text that is meant to be empty, as opposed to a key that is absent.
			if (resource == null || resource.Trim().Length == 0)
				resource = id;
			else if (resource == "-NONE-")
				resource = "";

			// fix the duplicate MRM.resmgr entries to same name
			resource = resource.Replace("EvbeDex.Web.CustomPageBase_", "$");

			return resource;
		}
		/// <summary>
		/// Gets the global resource string.
		/// </summary>
		/// <param name="id">Resource id</param>
		/// <returns>Expanded resource string</returns>
		public static string GetGlobalResourceString(string id)
		{
			string resource = MRM.GetString(id);
			if (resource == null || resource.Trim().Length == 0)
				resource = "<font color=red>[" + id + "]</font>";
			else if (resource == "-NONE-")
				resource = "";

			// fix the duplicate MRM.resmgr entries to same name
			resource = resource.Replace("EvbeDex.Web.CustomPageBase_", "$");

			return resource;
		}

		/// <summary>
		/// Gets the global resource string.
		/// </summary>
		/// <param name="id">Resource id</param>
		/// <returns>Expanded resource string</returns>
		public static string GetGlobalResourceString(string id, string charsToStripOffId)
		{
			ResourceManager resManager = ResourceManager.MRM;
			string resource = resManager.GetString(id, charsToStripOffId);
			if (resource == null || resource.Trim().Length == 0)
				resource = "<font color=red>[" + id + "]</font>";
			else if (resource == "-NONE-")
				resource = "";

			// fix the duplicate MRM.resmgr entries to same name
			resource = resource.Replace("EvbeDex.Web.CustomPageBase_", "$");

			return resource;
		}
		/// <summary>
		/// The copyright line shown in page footers, reports and the about box, as HTML.
		/// </summary>
		public static string CopyrightHtml
		{
			get { return string.Format(CultureInfo.InvariantCulture, "&copy; 2003-{0} Example Vendor Inc.  All Rights Reserved.", DateTime.Now.Year); }
		}

		private static ResourceManager _mrm;
		/// <summary>
		/// EvbeDex.Common.ResourceManager 
		/// </summary>
		public static ResourceManager MRM
		{
			get
			{
				// Built on first access from the site's Skins\_languages folder. The constructor
				// is protected, so this is the entry point for callers.
				if (_mrm == null)
					_mrm = new ResourceManager(WebPath.PhysicalAppPath + Path.Combine("Skins", "_languages"));
				return _mrm;
			}
		}

		#region Constructors
		/// <summary>
		///  Constructor specifying the language folder to use for resource expansion
		/// </summary>
		/// <param name="langFolder">The language folder, usually relative to the site base url</param>
		protected ResourceManager(string langFolder)
		{
			LangFolder = langFolder;
			LoadTables();
			SetWatcher();
		}

		#endregion Constructors

		#region GetString functions
		/// <summary>
		/// Translates a token to language
		/// </summary>
		/// <param name="id">ID to look up</param>
		/// <returns>Translated string</returns>
		public string GetString(string id)
		{
			return GetString(id, "");
		}
		/// <summary>
		/// Translates a token to language
		/// </summary>
		/// <param name="id">ID to look up</param>
		/// <returns>Translated string</returns>
		public string GetString(string id, string charsToStripOffId)
		{
			// Both hit logs run before the null check and before lower-casing, so they record the
			// id exactly as the caller passed it.
			LogResourceHit(id);
			LogResourceHitAll(id);

			if (charsToStripOffId == null) charsToStripOffId = "";
			if (id == null) throw new ArgumentNullException("id");
			id = id.ToLower(CultureInfo.InvariantCulture);
			Hashtable ht = null;
			string sVal = null;

			// The watcher only sets the flag. The tables are rebuilt here, on the next lookup,
			// under the writer lock and before the reader lock is taken.
			if (Reload) LoadTables();

			string begin = "";
			string end = "";
			// The thread slot switches debug markup on: "test" wraps the text in a span titled
			// with the key, and "showtags" shows the key in brackets before the text.
			LocalDataStoreSlot slot = Thread.GetNamedDataSlot("resourcetest");
			object obj = Thread.GetData(slot);
			if (obj != null && obj.ToString() == "test")
			{
				if (charsToStripOffId.Length > 0)
				{
					// This removes as many leading characters as charsToStripOffId has, not those
					// characters themselves. With "abc_" and id "abc_save", the title is "$save".
					begin = string.Format(CultureInfo.CurrentCulture, "<span title=${0} class=trans>", id.Substring(charsToStripOffId.Length));
				}
				else
				{
					begin = string.Format(CultureInfo.CurrentCulture, "<span title={0} class=trans>", id);
				}
				begin = begin.Replace("EvbeDex.Web.CustomPageBase_", "$");
				end = "</span>";
			}
			else if (obj != null && obj.ToString() == "showtags")
			{
				if (charsToStripOffId.Length > 0)
				{
					begin = string.Format(CultureInfo.CurrentCulture, "<span class=trans><font class=transtag>[${0}]</font> ", id.Substring(charsToStripOffId.Length));
				}
				else
				{
					begin = string.Format(CultureInfo.CurrentCulture, "<span class=trans><font class=transtag>[{0}]</font> ", id);
				}
				begin = begin.Replace("EvbeDex.Web.CustomPageBase_", "$");
				end = "</span>";
			}

			try
			{
				rwl.AcquireReaderLock(-1);
				ht = htThisLang();
				if (ht != null)
					sVal = (string)ht[id];
				// An empty value counts as missing, so the lookup falls through to the next
				// language.
				if (sVal != null && sVal.Length > 0)
					return begin + sVal + end;

				// The parent is tried only for culture names longer than two characters, e.g.
				// "pt-BR" falls back to "pt". "en" is always the last resort.
				if (Thread.CurrentThread.CurrentUICulture.Name.Length > 2)
				{
					ht = htParentLang();
					if (ht != null)
						sVal = (string)ht[id];

					if (sVal != null && sVal.Length > 0)
						return begin + sVal + end;
				}

				ht = htDefaultLang();
				if (ht != null)
					sVal = (string)ht[id];

				if (sVal != null && sVal.Length > 0)
					return begin + sVal + end;

				LogResourceMiss(id);
				// On a miss the result is empty unless debug markup is on. Callers treat empty as
				// missing and show the id.
				return begin + end;
			}
			finally
			{
				rwl.ReleaseReaderLock();
			}
		}
		#endregion GetString functions

		#region Private Members - Language
		private string LangFolder = string.Empty;

		private Hashtable HTLanguages = new Hashtable(16);

		/// <summary>
		/// Current user's language.
		/// </summary>
		private Hashtable htThisLang()
		{
			return (Hashtable)HTLanguages[Thread.CurrentThread.CurrentUICulture.Name.ToLower(CultureInfo.InvariantCulture)];
		}

		/// <summary>
		/// Current user's parent language.
		/// </summary>
		private Hashtable htParentLang()
		{
			return (Hashtable)HTLanguages[Thread.CurrentThread.CurrentUICulture.Name.Split('-')[0].ToLower(CultureInfo.InvariantCulture)];
		}

		/// <summary>
		/// System'd default language.
		/// </summary>
		private Hashtable htDefaultLang()
		{
			return (Hashtable)HTLanguages[("en")];
		}

		private void LoadTables()
		{
			try
			{
				rwl.AcquireWriterLock(-1);

				DirectoryInfo di = new DirectoryInfo(LangFolder);

				// get files here!
				FileInfo[] fi = di.GetFiles("*.xml");
				foreach (FileInfo f in fi)
					if (string.Compare(f.Name, "languages.xml", true, CultureInfo.InvariantCulture) != 0) // skip languages file
						LoadTable(f.Name.Substring(0, f.Name.Length - f.Extension.Length), f.FullName);
			}
			catch
			{ }
			finally
			{
				rwl.ReleaseWriterLock();
				// The flag is cleared even when loading failed, so a bad file is not retried until
				// it changes again.
				Reload = false;
			}
		}

		/// <summary>
		/// Load lastest language files
		/// </summary>
		/// <param name="locale">Locale of language (en is english, jp is Japanese, etc)</param>
		/// <param name="path">Path to file</param>
		private void LoadTable(string locale, string path)
		{
			string attName = "";
			string attVal = "";
			try
			{
				Hashtable NewestLanguage;
				// Entries are merged into the existing table, so a key removed from a file keeps
				// its old text after a reload.
				object ht = HTLanguages[locale.ToLower(CultureInfo.InvariantCulture)];
				if (ht == null)
				{
					NewestLanguage = new Hashtable(1024);
					HTLanguages[locale.ToLower(CultureInfo.InvariantCulture)] = NewestLanguage;
				}
				else
					NewestLanguage = (Hashtable)ht;
				XmlDocument xDoc = new XmlDocument() ;
				// No external DTDs or entities are fetched while the file is loaded.
				xDoc.XmlResolver = null;
				xDoc.Load(path);
				foreach(XmlNode N1 in xDoc.SelectSingleNode("root").ChildNodes)
				{
					if (N1.NodeType != XmlNodeType.Comment)
					{
						// A child element without a "name" attribute throws here, and the whole
						// locale is then removed.
						attName = N1.Attributes["name"].Value.ToString();
						attVal = N1.InnerText;
						NewestLanguage[N1.Attributes["name"].Value.ToLower(CultureInfo.InvariantCulture)] = N1.InnerText;
					}
				}
			}
			catch (Exception exc)
			{
				// attName still holds the last key that loaded, which helps locate the bad node.
				Debug.Write("Error right after \"" + attName + "\": " + exc.ToString());
				HTLanguages.Remove(locale.ToLower(CultureInfo.InvariantCulture));
			}
		}
		#endregion Private Members - Language

		#region Private Members - FileSystemWatcher
		private void SetWatcher()
		{
			try
			{
				fsw = new FileSystemWatcher(LangFolder, "*.xml");
				fsw.Changed += new FileSystemEventHandler(fsw_Event);
				// Only content writes trigger a reload.
				fsw.NotifyFilter = NotifyFilters.LastWrite;
				fsw.IncludeSubdirectories = false;
				fsw.EnableRaisingEvents = true;
			}
			catch
			{
			}
		}
		private FileSystemWatcher fsw;
		private bool Reload;

		private void fsw_Event(object sender,FileSystemEventArgs e)
		{
			Reload = true;
		}
		#endregion Private Members - FileSystemWatcher

		#region IDisposable Members
		/// <summary>
		/// Dispose object
		/// </summary>
		public void Dispose()
		{
			Dispose(true);

			GC.SuppressFinalize(this);
		}
		/// <summary>
		/// Dispose object
		/// </summary>
		/// <param name="disposing"></param>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (fsw != null)
				{
					fsw.Dispose();
					fsw = null;
				}
				// Disposing any instance also disposes the shared instance, so the next MRM access
				// builds a new one.
				if (_mrm != null)
				{
					ResourceManager mrm = _mrm;
					_mrm = null;
					mrm.Dispose();
				}
			}
			
			// This also runs from the finalizer, where only managed tables are cleared.
			HTLanguages.Clear();
		}
		/// <summary>
		/// Finalize object
		/// </summary>
		~ResourceManager()
		{
			Dispose(false);
		}
		#endregion IDisposable Members
	}
}
