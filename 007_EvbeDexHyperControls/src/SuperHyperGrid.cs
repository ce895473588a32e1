using System.Collections.Generic;

namespace EvbeDex.HyperControls
{
    public delegate SuperHyperGrid GetGridDelegate(SuperHyperGrid HG, bool IsCallback, string sessionKey);
    /// <summary>
    /// The two out values hand back the full row count and a last uid alongside the requested page
    /// of rows.
    /// </summary>
    public delegate object GetDataDelegate(out int virtualCount, out uint lastUid, string sessionKey, int startRow, int endRow);
    public delegate List<string> GetUidsDelegate(string start, string end, bool all);
    public enum SuperHyperColumnType
    {
        Text,
    }
}
