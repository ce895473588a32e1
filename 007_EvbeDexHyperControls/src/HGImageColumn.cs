/*
 * Renders a grid cell as an HTML img tag. The image URL is read from ImageUrlField on the data
 * item and passed through ImageUrlFormatString. Optional alt text comes from DataField formatted
 * by DataFormatString and attribute-encoded. Both constructors lock the column to 22 pixels wide
 * and center it.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
  public class HGImageColumn : HGDataColumn
  {
    public string ImageUrlField = String.Empty;
    public string ImageUrlFormatString = String.Empty;
    public string ImageAlign = "absmiddle";
    /// <summary>
    /// When true, SizeStr is emitted as an inline style, so every image renders at that fixed size.
    /// </summary>
    public bool _fixedSize = false;
    public string SizeStr = "height:16px;width:16px";

    public HGImageColumn()
    {
        MinWidth = new Unit(22, UnitType.Pixel);
        MaxWidth = new Unit(22, UnitType.Pixel);
        LockedWidth = true;

        HorizontalAlign = HorizontalAlign.Center;

    }
    /// <summary>
    /// This constructor does not chain to the parameterless one, so the width and alignment
    /// defaults are repeated here.
    /// </summary>
    public HGImageColumn(string ImageUrlField, string ImageUrlFormatString)
    {
        MinWidth = new Unit(22, UnitType.Pixel);
        MaxWidth = new Unit(22, UnitType.Pixel);
        LockedWidth = true;

        HorizontalAlign = HorizontalAlign.Center;

        this.ImageUrlField = ImageUrlField;
        this.ImageUrlFormatString = ImageUrlFormatString;
    }

    public override string RenderedString(object dataItem, string gridname, int rowNum)
    {
        string altString = string.Empty;
        string urlone = string.Empty;

        if (!String.IsNullOrEmpty(this.DataField))
            altString = " alt=\"" + HttpUtility.HtmlAttributeEncode(DataBinder.GetPropertyValue(dataItem, DataField, DataFormatString)) + '"';
 
        if( !String.IsNullOrEmpty(ImageUrlField) )                
            urlone = DataBinder.GetPropertyValue(dataItem, ImageUrlField) as string;

        // A row with an empty URL gets an empty cell instead of a broken image; with no
        // ImageUrlField, the format string alone supplies the same URL for every row.
        if (string.IsNullOrEmpty(urlone) && !string.IsNullOrEmpty(ImageUrlField))
            return "";
        // For example, a format of "icons/{0}.gif" and a field value of "ok" give "icons/ok.gif".
        urlone = string.Format(ImageUrlFormatString, urlone);

        const string templ = "<img{0} src=\"{1}\" align=\"{2}\" {3}/>";
        return String.Format(templ, altString, CleanUrl(urlone), ImageAlign, _fixedSize ? "style=\"" + SizeStr + "\"" : "");
    }
  }
}
