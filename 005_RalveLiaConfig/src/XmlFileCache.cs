/*
 * Keeps one XmlFileCacheEntry per file name in a process-wide, case-insensitive table, creating
 * entries on first Load and calling Load on cached ones again. A running size total is kept, and
 * every so often the least recently hit entries are closed and dropped until the table holds at
 * most 50 entries and at most MAX_CACHE_SIZE.
 */
using System;
using System.Collections;
using System.Collections.Specialized;

namespace RalveLia.Config {
	#region XmlFileCache Class

	public class XmlFileCache : IDisposable {
		#region private fields
		
		public const int MAX_CACHE_SIZE=1024*1024*5;//5MB
		public const int MAX_CACHE_FILES=50;
		public const int ITERATIONS_BEFORE_CLEANUP=20;

		protected static int CurrentIterations=0;
		protected static int CurrentCacheSize=0;
		public static object Locker="XmlFileCache.Locker";
		public static Hashtable CacheTable=Hashtable.Synchronized( CollectionsUtil.CreateCaseInsensitiveHashtable(MAX_CACHE_FILES));
		#endregion
		#region Construction
		protected XmlFileCache() {
			
		}

		#endregion
		#region public functions

		public static void Remove(string XmlFilename) {
			XmlFileCacheEntry entry=null;
			lock(Locker) {
				entry=(XmlFileCacheEntry)CacheTable[XmlFilename];
				if(entry!=null) {
					CurrentCacheSize-=entry.CacheSize;
					entry.Close();
					CacheTable.Remove(XmlFilename);
				}
			}
	}

		/// <summary>
		/// gets a cache entry for an xml/schema file - handling all the work of cache management for you
		/// </summary>
		public static XmlFileCacheEntry Load(string XmlFilename, string XsdFilename, bool UseFSW, bool LoadXMLFromResource) {
			XmlFileCacheEntry entry=null;
			lock(Locker) {
				if(CacheTable.ContainsKey(XmlFilename)){
					entry=(XmlFileCacheEntry)CacheTable[XmlFilename];
					// The size is added only when an entry is created, so a reload does not change
					// CurrentCacheSize.
					entry.Load();
				} else {
					entry=new XmlFileCacheEntry(XmlFilename, XsdFilename, UseFSW, LoadXMLFromResource);
					CacheTable[XmlFilename]=entry;
					CurrentCacheSize+=entry.CacheSize;
				}
				// The counter reaches 21 on the twenty-first call, which triggers a cleanup and
				// resets it to zero.
				CurrentIterations++;
				if(CurrentIterations>ITERATIONS_BEFORE_CLEANUP) {
					CurrentIterations=0;
					CleanCache();
				}
			}
			return entry;
		}

		public void Dispose() {
			lock(Locker) {
				foreach(XmlFileCacheEntry entry in CacheTable.Values){
					entry.Close();//close entries watchers and writes
				}
				CacheTable.Clear();//erase all entries
				CurrentCacheSize=0;
			}
		}
		#endregion

		#region protected functions
		/// <summary>
		/// Takes no lock itself; Load calls it while holding Locker. With 53 entries and 4MB
		/// cached, the first total is 3 and the second negative, so the three entries hit longest
		/// ago are removed.
		/// </summary>
		public static void CleanCache() {
			int NumItemsRemovedForSize=0;
			long NumItemsRemovedForCount=0;
			NumItemsRemovedForSize=CacheTable.Count-MAX_CACHE_FILES;
			NumItemsRemovedForCount=CurrentCacheSize-MAX_CACHE_SIZE;

			while(CacheTable.Count>0 && (NumItemsRemovedForSize>0 || NumItemsRemovedForCount>0)) {
				string      key=string.Empty;
				DateTime    oldestHitTime=DateTime.MaxValue;
				XmlFileCacheEntry item=null;
				XmlFileCacheEntry itemToRemove=null;
				int		    itemSize=0;

				foreach(string CacheTableKey in CacheTable.Keys)  {
					item = (XmlFileCacheEntry) CacheTable[CacheTableKey];
					if (item.LastHit < oldestHitTime) {
						itemToRemove = item;
						key = CacheTableKey;
						oldestHitTime = item.LastHit;
						itemSize=item.CacheSize;
					}
				}
				// key stays empty only if no entry has a LastHit before DateTime.MaxValue, and
				// then the loop ends.
				if(key.Length==0) {
					break;
				}
				if (itemToRemove == null) return;
				itemToRemove.Close();
				CacheTable.Remove(key);

				NumItemsRemovedForSize--;
				NumItemsRemovedForCount-=itemSize;
				CurrentCacheSize-=itemSize;
			}
		}
		#endregion

	}
	#endregion
}
