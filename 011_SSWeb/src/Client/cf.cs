namespace SSWeb.Client
{
    /// <summary>
    /// A grid row of an id and the name shown for it
    /// </summary>
    public class cf<TId, TName>
    {
        public cf(TId id, TName displayName)
        {
            ID = id;
            DisplayName = displayName;
        }

        public TId ID { get; set; }

        public TName DisplayName { get; set; }
    }
}
