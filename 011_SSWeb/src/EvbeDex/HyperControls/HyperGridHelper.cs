using System;
using System.Linq;
using System.Web.UI;

namespace EvbeDex.HyperControls
{
    public static class HyperGridHelper
    {
        /// <summary>
        /// Grid Data Biniding for in memory linq objects that queries for the total number of results, calculates
        /// the number of pages available to the pager, and then queries for he requested page
        /// </summary>
        /// <typeparam name="T">Object type that the Linq query returns</typeparam>
        /// <param name="g">The grid</param>
        /// <param name="hp">The pager</param>
        /// <param name="itemsPerPage">How many items to display per page.  WARNING! This is not HyperPager.ItemsPerPage</param>
        /// <param name="source">a Linq query to linqtosql</param>
        /// <returns>The total number of results returned</returns>
        public static int DataBindToLinq<T>(this HyperGrid g, HyperPager hp, int itemsPerPage, IQueryable<T> source)
        {
            //Get the total number of results
            //We do this in case the number of row changes (another user might be altering the DB)
            int count = source.Count();
            
            //Ensure the pager is set correctly
            hp.SetupPageLimits(itemsPerPage, count);

            //Select out just the page we need
            IQueryable<T> linqResults = source.Skip(hp.StartIndex).Take(hp.ItemsPerPage);

            //Bind the data to the grid
            g.QuickBind(linqResults.ToList());

            //Was there anything to show?
            if (hp != null)
            {
                hp.Visible = count > 0;
            }
            return count;
        }

        public static int DataBindToLinq<T>(this HyperGrid g, HyperPager hp, int itemsPerPage, System.Collections.Generic.IEnumerable<T> source)
        {
            //Get the total number of results
            //We do this in case the number of row changes (another user might be altering the DB)
            int count = source.Count();
            
            //Ensure the pager is set correctly
            hp.SetupPageLimits(itemsPerPage, count);

            //Select out just the page we need
            var linqResults = source.Skip(hp.StartIndex).Take(hp.ItemsPerPage);

            //Bind the data to the grid
            g.QuickBind(linqResults.ToList());

            //Was there anything to show?
            if (hp != null)
            {
                hp.Visible = count > 0;
            }
            return count;
        }

    }
}
