using System.IO;

namespace SStatSvc.Stats
{
	/// <summary>
	/// Stats item object that just wraps a simple integer... nothing fancy. 
	/// Basically a text item without the text.  Also doesn't count for bandwidth or ip counts in general.
	/// </summary>
	public class IntStatsItemRecord : Stats.DailyTotalStatsRecordBase
	{
		public int Value;

		public override object Key
		{
			get
			{
				return Value;
			}
		}
		
		public IntStatsItemRecord()
		{
		}
		
		public override void Save(BinaryWriter writer)
		{
			// A fixed size word is written first for the file format; Load reads it and ignores
			// it.
			writer.Write(24);	//	clsize()
			writer.Write(Value);
			// and write out all the hourly data
			SaveHourlyData(writer);
		}
		
		public override void Load(BinaryReader reader)
		{
			reader.ReadInt32();		//	data size
			Value = reader.ReadInt32();
			
			LoadHourlyData(reader);

		}
	
		public override void Clear()
		{
			Value = 0;
			base.Clear();
		}
	}
}
