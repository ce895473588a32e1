/*
 * Read-only name and value pair; both strings are fixed by the constructor and exposed through
 * getters only.
 */
namespace EnterpriseDT.Net.Ftp.Script
{
	public class ScriptVariable
    {
		public string Name
		{
            get { return name; }
		}

        public string Value
        {
            get { return val; }
        }

		private string name;
        private string val;

		public ScriptVariable(string name, string val)
		{
			this.name = name;
			this.val = val;
		}
	}
}
