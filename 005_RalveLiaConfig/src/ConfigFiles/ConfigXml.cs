using System;
using System.IO;
using System.Xml.Serialization;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// Reads and writes one config file with the XmlSerializer. A missing file reads as null; a
	/// broken one throws. Writing goes through a temporary file so a failed write leaves the old file.
	/// </summary>
	public static class ConfigXml {
		public static T Load<T>(string path) where T : class {
			if(!File.Exists(path)) {
				return null;
			}
			using(FileStream fs=new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) {
				return (T)new XmlSerializer(typeof(T)).Deserialize(fs);
			}
		}

		public static void Save<T>(string path, T data) {
			Directory.CreateDirectory(Path.GetDirectoryName(path));
			string temp=path+".tmp";
			using(FileStream fs=new FileStream(temp, FileMode.Create, FileAccess.Write)) {
				new XmlSerializer(typeof(T)).Serialize(fs, data);
			}
			if(File.Exists(path)) {
				File.Delete(path);
			}
			File.Move(temp, path);
		}
	}
}
