/*
 * Keeps the latest error text for each site and category in a static two-level table, from SiteID
 * to category to a timestamped message, with all access under one lock object. SetError records or
 * clears an entry. Both GetErrors overloads format the stored entries as text, and they hide a
 * site's Import error whenever that site also has an FTP error.
 */
using System;
using System.Collections;
using System.Text;
using SStatSvc.Control;

namespace SStatSvc.Config
{
	public class LastErrorLog
	{
		public enum Categories
		{
			FTP,
			Import,
			Query
		}; 
		/// <summary>
		/// Keyed by int SiteID; each value is a Hashtable keyed by a Categories value.
		/// </summary>
		public static Hashtable htErrors = new Hashtable();
		/// <summary>
		/// Every read and write of htErrors and of its inner tables happens while this object is
		/// locked.
		/// </summary>
		protected static object htErrorsLocker = "htErrorsLocker";

		protected LastErrorLog() { }
		
		/// <summary>
		/// A nonempty Error is stored with the current short date and time in front; an empty one
		/// removes that category's entry. A site's inner table is created on first use and is kept
		/// even after it becomes empty.
		/// </summary>
		public static void SetError(int SiteID,Categories Category, string Error)
		{
			Hashtable siteErrors;
			lock(htErrorsLocker)
			{
				siteErrors = null;
				siteErrors = (Hashtable)htErrors[SiteID];
				if(siteErrors==null)
				{
					siteErrors = new Hashtable();
					htErrors[SiteID] = siteErrors;
				}
				if(Error.Length>0)
				{
					siteErrors[Category] = String.Format("{0:d} {0:t} - {1}",DateTime.Now,Error);
				}
				else
				{
					siteErrors.Remove(Category);
				}
			}
		}
		public static string GetErrors(int SiteID)
		{
			StringBuilder sbErr = new StringBuilder();
			Hashtable siteErrors;
			lock(htErrorsLocker)
			{
				siteErrors = null;
				siteErrors = (Hashtable)htErrors[SiteID];
				if(siteErrors!=null)
				{
					bool ftpExists = false;
					foreach(DictionaryEntry de in siteErrors)
					{
						// Enum keys compare by name here, so Categories.FTP matches "FTP".
						if(de.Key.ToString() == "FTP")
							ftpExists = true;
					}
					foreach(DictionaryEntry de in siteErrors)
					{
						if(de.Key.ToString() != "Import" || !ftpExists) // Only show import errors if there's not also an FTP error.  Generally FTP errors caused Import errors.
						{
							// Entries are joined with CRLF, in Hashtable enumeration order rather
							// than enum order.
							if(sbErr.Length>0)
							{
								sbErr.Append("\r\n");
							}
							sbErr.AppendFormat("{0} Error: {1}",de.Key,de.Value);
						}
					}
				}
			}
			return sbErr.ToString();
		}

		/// <summary>
		/// Maps each site ID, as a string, to the same text GetErrors(int) builds; a site whose
		/// table is empty maps to "". SortedList orders the keys as strings, so "10" sorts before
		/// "9".
		/// </summary>
		public static SortedList GetErrors()
		{
			SortedList ret = new SortedList();
			StringBuilder sbErr = new StringBuilder();
			lock(htErrorsLocker)
			{
				foreach(DictionaryEntry de in htErrors)
				{
					bool ftpExists = false;
					// Reset the shared buffer for each site.
					sbErr.Length=0;
					foreach(DictionaryEntry de2 in (Hashtable)de.Value)
					{
						if(de2.Key.ToString() == "FTP")
							ftpExists = true;
					}
					foreach(DictionaryEntry de2 in (Hashtable)de.Value)
					{
						if(de2.Key.ToString() != "Import" || !ftpExists)  // Only show import errors if there's not also an FTP error.  Generally FTP errors caused Import errors.
						{
							if(sbErr.Length>0)
							{
								sbErr.Append("\r\n");
							}
							sbErr.AppendFormat("{0} Error: {1}",de2.Key,de2.Value);
						}
					}
					ret[de.Key.ToString()] = sbErr.ToString();
				}
			}
			return ret;
		}
	}
}
