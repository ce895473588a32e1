/*
 * Sleeps for time milliseconds on every records-th call; with records set to 100, that is calls
 * 100, 200, and so on.
 */
namespace SStatSvc.Utility
{
	public class ReleaseCPU
	{
		int CPUCounter = 0;

		public void Release(int records, int time)
		{
			CPUCounter++;
			if ((CPUCounter % records) == 0)
			{
				System.Threading.Thread.Sleep(time);
			}
		}
	}
}
