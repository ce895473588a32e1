namespace SStatSvc.LogFiles
{
    /// <summary>
    /// Defines cache hit status.
    /// </summary>
    /// <remarks>There are two possibilities - either this is a cache hit, or a cache miss.</remarks>
    public enum CacheHitType : byte
    {
	    /// <summary>
	    /// Cache miss
	    /// </summary>
	    CacheMiss = 0,
	
	    /// <summary>
	    /// Cache hit
	    /// </summary>
	    CacheHit = 1
    }
}
