/*
 * Keeps a DataSet read from an XML file and an optional schema; the constructor loads it, and
 * later Load calls reread only when the entry is marked dirty. Streams come from the file system
 * or, when reading from resources, from this assembly's first embedded resource whose name ends
 * with a dot and the file name. A FileSystemWatcher, set up only for existing files not read from
 * resources, marks the entry dirty on change; Close stops it.
 */
using System;
using System.Data;
using System.IO;
using System.Reflection;

namespace RalveLia.Config {
	/// <summary>
	/// One cached xml/schema pair read into a DataSet, from this assembly's embedded resources or
	/// from the files; a watcher drops file data when the xml file changes.
	/// </summary>
	public class XmlFileCacheEntry {
		public DataSet ds;
		public int CacheSize;
		public DateTime LastHit=DateTime.MinValue;
		protected string XmlFilename;
		protected string XsdFilename;
		protected bool LoadXMLFromResource;
		protected bool dirty=true;
		protected FileSystemWatcher fsw;

		public XmlFileCacheEntry(string XmlFilename, string XsdFilename, bool UseFSW, bool LoadXMLFromResource) {
			this.XmlFilename=XmlFilename;
			this.XsdFilename=XsdFilename;
			this.LoadXMLFromResource=LoadXMLFromResource;
			if(UseFSW && !LoadXMLFromResource && File.Exists(XmlFilename)) {
				fsw=new FileSystemWatcher(Path.GetDirectoryName(Path.GetFullPath(XmlFilename)), Path.GetFileName(XmlFilename));
				fsw.Changed+=delegate { dirty=true; };
				fsw.EnableRaisingEvents=true;
			}
			Load();
		}

		public void Load() {
			LastHit=DateTime.Now;
			// Every call refreshes LastHit, even when the cached data is returned.
			if(!dirty && ds!=null) {
				return;
			}
			// Both reads go into a new DataSet that is swapped in only after they succeed, so a
			// failed read keeps the old data and leaves the entry dirty.
			DataSet newDs=new DataSet();
			if(XsdFilename!=null && XsdFilename.Length>0) {
				using(Stream xsd=Open(XsdFilename)) {
					newDs.ReadXmlSchema(xsd);
				}
			}
			using(Stream xml=Open(XmlFilename)) {
				CacheSize=(int)xml.Length;
				newDs.ReadXml(xml);
			}
			ds=newDs;
			dirty=false;
		}

		protected Stream Open(string filename) {
			if(!LoadXMLFromResource) {
				return File.OpenRead(filename);
			}
			Assembly asm=typeof(XmlFileCacheEntry).Assembly;
			foreach(string name in asm.GetManifestResourceNames()) {
				// The suffix match ignores the resource's namespace prefix, and the leading dot
				// stops "MyReport.xml" matching a request for "Report.xml".
				if(name.EndsWith("."+filename, StringComparison.OrdinalIgnoreCase)) {
					return asm.GetManifestResourceStream(name);
				}
			}
			throw new FileNotFoundException("Resource not found", filename);
		}

		public void Close() {
			if(fsw!=null) {
				fsw.EnableRaisingEvents=false;
				fsw.Dispose();
				fsw=null;
			}
		}
	}
}
