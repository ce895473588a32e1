/*
 * Converts byte counts to binary kilobytes and megabytes (divisors 1024 and 1048576).
 */
namespace EvbeDex.Common
{
	public static class MathFunctions
	{
		public static double BytesToKBytes(double bytes)
		{
			return bytes / 1024.0;
		}

		public static double BytesToMBytes(double bytes)
		{
			return bytes / (1024.0 * 1024.0);
		}
	}
}
