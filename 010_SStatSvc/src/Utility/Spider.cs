/*
 * Declares an empty Spider class with only a parameterless constructor.
 */
namespace SStatSvc.Utility
{
	public class Spider
	{
		public Spider()
		{
		}
	}
}
