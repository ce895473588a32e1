/*
 * Renders a HyperGrid cell from several data fields at once. The comma-separated DataFields are
 * passed, in order, as the arguments of DataFormatString. For example, fields "First,Last" with
 * format "{0} {1}" give "Ann Lee". With no DataFields it falls back to the single-field rendering
 * of HGDataColumn.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using System.Web.Compilation;
using System.Web.UI.HtmlControls;

namespace EvbeDex.HyperControls
{
     public class HGMultipleDataColumn : HGDataColumn
    {
        protected String _dataFields = String.Empty;
        protected string[] _dataFieldArray = new string[0];

        public string DataFields
        {
            get { return _dataFields; }
            // Split on commas without trimming, so field names must not have spaces around the
            // commas.
            set { _dataFields = value; _dataFieldArray = _dataFields.Split(','); }
        }

        public HGMultipleDataColumn() { }
        public HGMultipleDataColumn(String DataField, String FormatString, String HeaderText)
            : this()
        {
            DataFields = DataField;
            this.HeaderText = HeaderText;
            this.DataFormatString = FormatString;
        }

        protected object[] tempvals = null;
        public override string RenderedString(object dataItem, string gridname, int rowNum)
        {
            String ret = String.Empty;
            if (DataFields != string.Empty)
            {
                // The argument array is reused from row to row and is only reallocated when the
                // number of fields changes.
                if (tempvals == null || tempvals.Length != _dataFieldArray.Length) tempvals = new object[_dataFieldArray.Length];
                int i = 0;
                foreach (string field in _dataFieldArray)
                {
                    tempvals[i] = DataBinder.GetPropertyValue(dataItem, field);
                    ++i;
                }
                // DataFormatString must be set here, because String.Format needs a format string.
                // Unlike the base class, no word breaks are inserted.
                ret = String.Format(DataFormatString, tempvals);
                if (DashOnEmpty && string.IsNullOrEmpty(ret)) ret = DashString;
                if (HtmlEncode) ret = HttpUtility.HtmlEncode(ret);
                return ret;
            }
            else return base.RenderedString(dataItem, gridname, rowNum);
        }
    }
}
