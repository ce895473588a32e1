using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace RalveLia.Config.Events.Base {
	/// <summary>
	/// Keeps the items of one kind for all owners in an XML file in the Events folder of the config
	/// path, read on first use and again when the config path changes, written on every change.
	/// </summary>
	public class EventEntityStore<T> where T : EventEntityBase {
		private readonly string fileName;
		private readonly object locker=new object();
		private List<T> items;
		private string loadedPath;

		public EventEntityStore(string fileName) {
			this.fileName=fileName;
		}

		public string FilePath {
			get { return Path.Combine(AppConfigFile.ConfigPath, "Events", fileName); }
		}

		public List<T> GetAll(string owner) {
			lock(locker) {
				return Load().FindAll(delegate(T i) { return i.Owner==owner; });
			}
		}

		public T Get(string guid) {
			lock(locker) {
				return Load().Find(delegate(T i) { return i.GUID==guid; });
			}
		}

		/// <summary>
		/// Adds the item, or replaces the item with its GUID.
		/// </summary>
		public void Save(T item) {
			lock(locker) {
				List<T> list=Load();
				int i=list.FindIndex(delegate(T x) { return x.GUID==item.GUID; });
				if(i>=0) {
					list[i]=item;
				} else {
					list.Add(item);
				}
				Write(list);
			}
		}

		public void Delete(string owner, string guid) {
			lock(locker) {
				List<T> list=Load();
				if(list.RemoveAll(delegate(T i) { return i.Owner==owner && i.GUID==guid; })>0) {
					Write(list);
				}
			}
		}

		/// <summary>
		/// A missing file gives no items; a file that does not read is left as it is and gives none.
		/// </summary>
		private List<T> Load() {
			string path=FilePath;
			if(items!=null && loadedPath==path) {
				return items;
			}
			items=new List<T>();
			loadedPath=path;
			if(File.Exists(path)) {
				try {
					using(FileStream fs=File.OpenRead(path)) {
						items=(List<T>)new XmlSerializer(typeof(List<T>)).Deserialize(fs);
					}
				} catch(InvalidOperationException) {
				}
			}
			return items;
		}

		/// <summary>
		/// Writes a temp file first, so a failed write leaves the old file whole.
		/// </summary>
		private void Write(List<T> list) {
			string path=FilePath;
			Directory.CreateDirectory(Path.GetDirectoryName(path));
			string temp=path + ".tmp";
			using(FileStream fs=File.Create(temp)) {
				new XmlSerializer(typeof(List<T>)).Serialize(fs, list);
			}
			if(File.Exists(path)) {
				File.Delete(path);
			}
			File.Move(temp, path);
		}
	}
}
