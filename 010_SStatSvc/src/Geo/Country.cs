/*
 * Holds one country's code and name, set once in the constructor and read back through getters.
 */
namespace SStatSvc.Geo
{
	public class Country
	{
		private string code;
		private string name;

		public Country(string code, string name)
		{
			this.code = code;
			this.name = name;
		}

		public string getCode()
		{
			return this.code;
		}

		public string getName()
		{
			return this.name;
		}

	}
}
