using System.Web;

namespace SSWeb.HelperClasses.GridData.GridColumnFactory
{
    /// <summary>
    /// Generic wrapper for different ColumnFactorys. 
    /// </summary>
    public static class GridColumnFactory
    {
        /// <summary>
        /// Static constructor to generate the meta data
        /// </summary>
        static GridColumnFactory()
        {
            // One shared factory for the site grid, created on first use of this class.
            Sites = new SitesColumnFactory();
        }

        public static SitesColumnFactory Sites { get; set; }
    }
}
