using System;

namespace SSWeb.HelperClasses.GridData
{
    /// <summary>
    /// It stores the application search and sort criteria in the application session, so that
    /// search and sorting information not get lost while going from page to page.
    /// 
    /// Description : This is an ABSTRACT class of dataAccess.MetaDataBase class. YOU MUST EXTEND IT!
    /// Instantiation : It is only the extended form that should be instantiated. It contains the target 
    /// methods which save the values stored in the HTML form (search and sort) to your application session.
    /// 
    /// * NOTES *
    /// This class is needed for backwards compatibility with RalveLia. The
    /// MetaDataBase classes can be refactored into smaller sizes
    /// </summary>
    [Serializable]
    public abstract class MetaDataBase
    {
        /// <summary>
        /// Search and sort strings default to null until Reset runs or a subclass fills them in.
        /// </summary>
        public string SearchQuery { get; set; }
        public string SkinImages { get; set; }
        public string SortField { get; set; }
        public string SortOrder { get; set; }

        public virtual void Reset()
        {
            SearchQuery = "";
            SkinImages = "";
            SortField = "";
            SortOrder = "";
        }

        /// <summary>
        /// Subclasses must map SortField to a fixed set of column names rather than passing it
        /// through.
        /// </summary>
        public abstract string GetSortString();
        public abstract void Save(MetaDataBase md);
    }
}
