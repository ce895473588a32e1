using System.Data;

namespace RalveLia.Config.Remoting.Interfaces {
	/// <summary>
	/// A query text run on its own thread by ticket (tcp://host:50003/SSQuery).
	/// </summary>
	public interface ITask {
		string StartTask(string queryText);
		/// <summary>
		/// "finished|percent|action", for example "false|0|Starting"; "" for an unknown ticket.
		/// </summary>
		string GetTaskStatus(string ticket);
		DataSet GetTaskResults(string ticket);
		void AbortTask(string ticket);
	}
}
