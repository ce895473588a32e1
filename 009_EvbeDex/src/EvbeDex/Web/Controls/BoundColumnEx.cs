using System.Web; 
using System.ComponentModel;
using System.Web.UI; 
using System.Web.UI.WebControls; 

namespace EvbeDex.Web.Controls { 
	/// <summary>
	/// Extended boundColumn to allow for the alignment of the column on the columns header/footer/items.
	/// </summary>
	public class BoundColumnEx : BoundColumn {
		/// <summary>
		/// Horizontal alignment that will impact the entire column.
		/// </summary>
		[Bindable(true), DefaultValue(HorizontalAlign.NotSet)]
		public HorizontalAlign HorizontalAlign {
			get {
				// The setter writes all three styles, so the item style stands for the whole
				// column.
				return ItemStyle.HorizontalAlign;
			}
			set {
				HeaderStyle.HorizontalAlign	= value;
				ItemStyle.HorizontalAlign	= value;
				FooterStyle.HorizontalAlign = value;
			}
		}

	}	//	end class
}
