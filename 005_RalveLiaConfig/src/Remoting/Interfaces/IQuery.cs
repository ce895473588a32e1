using System.Collections.Generic;
using System.Data;
using RalveLia.Config.Remoting.POCO;

namespace RalveLia.Config.Remoting.Interfaces {
	/// <summary>
	/// Queries of the service (tcp://host:50003/SSQuery). The Execute methods run a query text
	/// ("select ... from fXxx(...)") at once; the query functions ("/Activity/Totals") take their
	/// inputs and give their results as JSON (QueryFunctionInputs, QueryResult), by ticket or at
	/// once.
	/// </summary>
	public interface IQuery {
		void ExecuteReturnNothing(string queryText, string[] otherVariables);
		string ExecuteReturnString(string queryText, string[] otherVariables);
		string ExecuteReturnXml(string queryText, string[] otherVariables);
		DataTable ExecuteReturnDataTable(string queryText, params string[] otherVariables);
		QueryDataReturn ExecuteReturnDataReturn(string queryText, string[] otherVariables);

		/// <summary>
		/// Starts the query function and gives the ticket for GetQueryStatus and GetQueryResults.
		/// </summary>
		string EnqueueQuery(string functionName, string inputsJson);
		string GetQueryStatus(string ticket);
		string GetQueryResults(string ticket);
		void AbortQuery(string ticket);
		string ExecuteAndWait(string functionName, string inputsJson);
		List<string> GetAvailableQueries();
		List<AvailableQueryResult> GetAvailableQueriesWithInputs();
	}
}
