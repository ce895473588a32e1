/*
 * Reads each row's new and deleted flags from two named boolean properties of the data item; an
 * empty or null field name turns that flag off, as the one-argument constructor does for the
 * deleted flag.
 */
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    public class HGFlagsColumn
    {
        public string NewField = "";
        public string DeletedField = "";

        public HGFlagsColumn(string NewField)
        {
            this.NewField = NewField;
        }

        public HGFlagsColumn(string NewField, string DeletedField)
        {
            this.NewField = NewField;
            this.DeletedField = DeletedField;
        }

        public bool IsNew(object dataItem, string gridname, int rowNum)
        {
            if (string.IsNullOrEmpty(NewField))
                return false;
            // The property must hold a bool; a null or non-bool value makes the cast throw, and
            // IsDeleted behaves the same way.
            return (bool)DataBinder.GetPropertyValue(dataItem, NewField);
        }

        public bool IsDeleted(object dataItem, string gridname, int rowNum)
        {
            if (string.IsNullOrEmpty(DeletedField))
                return false;
            return (bool)DataBinder.GetPropertyValue(dataItem, DeletedField);
        }
    }
}
