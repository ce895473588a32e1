/*
 * Import filter rules as XML-serializable classes; each subclass only sets type in its
 * constructor, and the XmlInclude list on the base lets a serializer of ImportFilterBase write and
 * read those subclasses.
 */
using System;
using System.Xml.Serialization;

namespace RalveLia.Config.ImportFilters {
	public enum ImportFilterType {
		IPAddress,
		Directory,
		Exact,
		HostHeader,
		RequestUri
	}

	public enum ImportFilterMatchBehaviorType {
		ExclusiveMatching,
		InclusiveMatchingOnly
	}

	/// <summary>
	/// A log processing rule of a site: lines whose value matches are left out of the import, or,
	/// with InclusiveMatchingOnly, only matching lines are imported.
	/// </summary>
	[Serializable]
	[XmlInclude(typeof(IpImportFilter)), XmlInclude(typeof(DirectoryImportFilter)), XmlInclude(typeof(FileImportFilter)),
	 XmlInclude(typeof(HostHeaderImportFilter)), XmlInclude(typeof(RequestUriImportFilter))]
	public class ImportFilterBase {
		/// <summary>
		/// A new GUID as 32 hex digits without hyphens (the "N" format), kept unless XML gives
		/// another.
		/// </summary>
		public string guid=Guid.NewGuid().ToString("N");
		/// <summary>
		/// The subclass constructors set it, but XmlSerializer assigns a value read from XML after
		/// the constructor runs, so the stored value wins.
		/// </summary>
		public ImportFilterType type;
		public ImportFilterMatchBehaviorType matchBehavior=ImportFilterMatchBehaviorType.ExclusiveMatching;
		public string filterValue="";
	}

	[Serializable]
	public class IpImportFilter : ImportFilterBase {
		public IpImportFilter() { type=ImportFilterType.IPAddress; }
	}

	[Serializable]
	public class DirectoryImportFilter : ImportFilterBase {
		public DirectoryImportFilter() { type=ImportFilterType.Directory; }
	}

	[Serializable]
	public class FileImportFilter : ImportFilterBase {
		/// <summary>
		/// Unlike the other subclasses, this one's name differs from its type value: it sets Exact.
		/// </summary>
		public FileImportFilter() { type=ImportFilterType.Exact; }
	}

	[Serializable]
	public class HostHeaderImportFilter : ImportFilterBase {
		public HostHeaderImportFilter() { type=ImportFilterType.HostHeader; }
	}

	[Serializable]
	public class RequestUriImportFilter : ImportFilterBase {
		public RequestUriImportFilter() { type=ImportFilterType.RequestUri; }
	}
}
