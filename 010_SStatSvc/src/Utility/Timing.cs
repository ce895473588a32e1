/*
 * Measures elapsed wall-clock time between StartTiming and StopTiming, and reports it in several
 * units. Each property recomputes the difference of the two stored instants, so the values change
 * only when one of the two calls is made again.
 */
using System;

namespace SStatSvc.Utility
{
	public class Timing
	{
		#region Declarations

		/// <summary>
		/// Start instant, with Counter2 as the stop instant; both default to MinValue, so reading
		/// after StartTiming but before StopTiming gives a negative span.
		/// </summary>
		private DateTime Counter1;
		private DateTime Counter2;

		#endregion //Declarations

		#region Constructors

		public Timing()
		{
		}

		#endregion //Constructors

		#region Properties
		#endregion //Properties

		#region Methods

		private static DateTime GetTiming()
		{
			// DateTime.Now is local time, so a clock or daylight-saving change between the two
			// calls shows up in the result.
			return DateTime.Now;
		}

		public void StartTiming()
		{
			Counter1 = GetTiming();
		}

		public void StopTiming()
		{
			Counter2 = GetTiming();
		}

		public double TotalHours
		{
			get
			{
				TimeSpan dif = Counter2.Subtract(Counter1);
				return dif.TotalHours;
			}
		}

		public double TotalMinutes
		{
			get
			{
				TimeSpan dif = Counter2.Subtract(Counter1);
				return dif.TotalMinutes;
			}
		}

		public double TotalSeconds
		{
			get
			{
				TimeSpan dif = Counter2.Subtract(Counter1);
				return dif.TotalSeconds;
			}
		}

		public double TotalMilliseconds
		{
			get
			{
				TimeSpan dif = Counter2.Subtract(Counter1);
				return dif.TotalMilliseconds;
			}
		}

		/// <summary>
		/// Milliseconds times 1000000 give nanoseconds; 2 ms reports 2000000.
		/// </summary>
		public double TotalNanoseconds
		{
			get
			{
				TimeSpan dif = Counter2.Subtract(Counter1);
				return dif.TotalMilliseconds * 1000000;
			}
		}

		#endregion //Methods
	}
}
