using System;

namespace SSWeb.HelperClasses.GridData
{
    /// <summary>
    /// Represents a type of GridColumnInfo
    /// </summary>
    [Serializable()]
    public enum GridDataType
    {
        /// <summary>
        /// Print the data as a string
        /// </summary>
        String,
        /// <summary>
        /// Print the data as a string and interpret any embedded HTML
        /// </summary>
        StringHtml,
        /// <summary>
        /// Print the data onto the page as an image
        /// </summary>
        Image,
        /// <summary>
        /// Print the data onto the page as a number
        /// </summary>
        Number,
        /// <summary>
        /// Print the data onto the page as a hyperlink
        /// </summary>
        Link,
        /// <summary>
        /// Print data as a datetime
        /// </summary>
        DateTime,
        /// <summary>
        /// Print data as a timespan
        /// </summary>
        TimeSpan
    }
}
