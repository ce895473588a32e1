using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace RalveLia.Config.ConfigFiles {
	/// <summary>
	/// A user's list of saved reports. It takes a List&lt;T&gt; or, from the 2.x pages, an ArrayList
	/// in assignment, and their calls (RemoveAll; ToArray(Type), Clone).
	/// </summary>
	[Serializable]
	public class ConfigList<T> : Collection<T> {
		public ConfigList() {
		}

		public ConfigList(IEnumerable items) {
			foreach(object item in items) {
				Add((T)item);
			}
		}

		public int RemoveAll(Predicate<T> match) {
			int removed=0;
			for(int i=Count-1; i>=0; i--) {
				if(match(this[i])) {
					RemoveAt(i);
					removed++;
				}
			}
			return removed;
		}

		public Array ToArray(Type type) {
			return new ArrayList(this).ToArray(type);
		}

		public ArrayList Clone() {
			return new ArrayList(this);
		}

		public static implicit operator ConfigList<T>(List<T> items) {
			return items==null ? null : new ConfigList<T>(items);
		}

		public static implicit operator ConfigList<T>(ArrayList items) {
			return items==null ? null : new ConfigList<T>(items);
		}
	}
}
