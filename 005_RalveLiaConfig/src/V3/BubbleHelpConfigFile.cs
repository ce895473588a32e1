/*
 * Reads bubble help items, each a text and a URL, from an XML file the first time Items is used,
 * passing texts that start with @ through the given localization delegate.
 */
using System;
using System.Xml;
using System.Globalization;
using System.Collections;

namespace RalveLia.Config.V3 
{
	public class BubbleHelpFile {
		private BubbleHelpItem[] items = new BubbleHelpItem[0];
		private string filePath = "";
		private bool loaded=false;
		/// <summary>
		/// loaded is set only after Load returns, so a Load that throws is tried again on the next
		/// access.
		/// </summary>
		public BubbleHelpItem[] Items {
			get {
				if(!this.loaded) {
					this.Load();
					this.loaded=true;
				}
				return this.items;
			}
		}

		private GetLocalizedStringDelegate GetLocalizedString;

		public BubbleHelpFile(string filePath, GetLocalizedStringDelegate getLocalizedStringFunction) {
			this.filePath=filePath;
			this.GetLocalizedString=getLocalizedStringFunction;
		}

		public void Load() {
			XmlTextReader xmltr=null;
			BubbleHelpItem item = null;
			ArrayList list = new ArrayList();
			try {
				xmltr=new XmlTextReader(this.filePath);
				xmltr.XmlResolver=null;
			
				while (xmltr.Read()){
					// The element name is matched in any case, but the Text and NavigateUrl
					// attribute names must match exactly; elements missing either are skipped.
					if (xmltr.NodeType == XmlNodeType.Element && xmltr.Name.ToLower(CultureInfo.InvariantCulture) == "bubblehelpitem"){
						string text=xmltr.GetAttribute("Text");
						string navigateUrl=xmltr.GetAttribute("NavigateUrl");
						if(text!=null && navigateUrl!=null) {
							if(this.GetLocalizedString != null && text.StartsWith("@")) {
								text=this.GetLocalizedString(text);
							}
							item=new BubbleHelpItem(text, navigateUrl);
							list.Add(item);
						}
					}
				}
				// With no items found, the earlier array stays, empty unless a previous Load
				// filled it.
				if(list.Count>0) {
					items = (BubbleHelpItem[])list.ToArray(typeof(BubbleHelpItem));
				}
			}finally {
				if(xmltr!=null) {
					xmltr.Close();
				}
			}
		}
	}
	
	public class BubbleHelpItem {
		public string name="";
		public string url="";
		public BubbleHelpItem(string name, string url) {
			this.name=name;
			this.url=url;
		}

	}
}
