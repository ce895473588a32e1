// Stand-in for the namespace Telerik.Web.UI.GridExcelBuilder (outside assembly Telerik.Web.UI).
// The callers in this tree import it and use nothing from it; this type only makes the namespace exist.
namespace Telerik.Web.UI.GridExcelBuilder
{
    internal static class NamespaceMarker
    {
    }
}
