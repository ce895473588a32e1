/*
 * Holds an SEO call's outcome as a flag, a code and a message; two chart view names alias other
 * values.
 */
using System;

namespace RalveLia.Config.SEO {
	public enum SeoChartViewOption {
		AllCharts,
		TrendOnly,
		None,
		VisualizationForTrend=TrendOnly,
		NoVisualizations=None
	}

	[Serializable]
	public class SeoCheckResult {
		public bool Result;
		public int ResultCode;
		public string Message="";
	}
}
