namespace EvbeDex.Events
{
	/// <summary>
	/// A named value an event is fired with; conditions and action variables (#Key#) read it by Key.
	/// </summary>
	public abstract class EventArgument
	{
		public string Key;
		public string DescriptionResourceId = "";

		protected EventArgument(string key)
		{
			Key = key;
		}

		public abstract object Value { get; }
	}

	public class EventArgumentString : EventArgument
	{
		private readonly string value;

		public EventArgumentString(string key, string value) : base(key)
		{
			this.value = value ?? "";
		}

		public override object Value
		{
			get { return value; }
		}
	}
}
