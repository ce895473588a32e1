/*
 * The grouping of a query function's rows, set through GroupBy.
 */
namespace RalveLia.Config.Remoting.POCO {
	public enum QueryGroupOptions {
		None,
		ByHour,
		ByDay,
		ByWeek,
		ByWeekday,
		ByMonth,
		ByQuarter,
		OneResult
	}
}
