namespace SSWeb.Client
{
    /// <summary>
    /// A grid row of an id and the name shown for it
    /// </summary>
    public class IdNamePair<TId, TName>
    {
        public IdNamePair(TId id, TName displayName)
        {
            ID = id;
            DisplayName = displayName;
        }

        public TId ID { get; set; }

        public TName DisplayName { get; set; }
    }
}
