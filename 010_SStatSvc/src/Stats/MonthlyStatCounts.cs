/*
 * Holds per-day totals of hits, page views, sessions and bandwidth for up to 31 days. Day slots
 * are indexed 0 to 30, and every slot starts at zero.
 */
namespace SStatSvc.Stats
{
    public class MonthlyStatCounts
    {
        public int[] Hits = new int[31];
        public int[] PageViews = new int[31];
        public int[] Sessions = new int[31];
        public long[] Bandwidth = new long[31];

        /// <summary>
        /// Initializes a new instance of the <see cref="MonthlyStatCounts"/> class.
        /// </summary>
        public MonthlyStatCounts()
        {
            System.Array.Clear(Hits, 0, 31);
            System.Array.Clear(PageViews, 0, 31);
            System.Array.Clear(Sessions, 0, 31);
            System.Array.Clear(Bandwidth, 0, 31);
        }
    }
}
