/*
 * Defines two per-client-IP daily statistics records, one of which also carries a spider id. Each
 * keys itself by the IP stored as a long. It serialises a leading int, then its own fields, then
 * the base class's hourly data, and reads them back in the same order.
 */
namespace SStatSvc.Stats
{

	public class ClientIPStatsItemRecord_Spider:DailyTotalStatsRecordBase
	{
		/// <summary>
		/// -1 is also the value Clear restores.
		/// </summary>
		public int SpiderID=-1;
		public long ClientIP;

    /// <summary>
    /// Returns the IP boxed as a long, so keys compare by value.
    /// </summary>
    public override object Key
    {
      get
      {
        return ClientIP;
      }
    }

    public ClientIPStatsItemRecord_Spider()
    {
    }

    public override void Save(System.IO.BinaryWriter writer)
    {
      // Load reads this leading int back but ignores it. The field order here must match Load
      // exactly, or the hourly data is read from the wrong offset.
      writer.Write((int)32);
      writer.Write((int)SpiderID);
      writer.Write((long)ClientIP);
      SaveHourlyData(writer);
    }

    public override void Load(System.IO.BinaryReader reader)
    {
      int version=reader.ReadInt32();
      SpiderID=reader.ReadInt32();
      ClientIP=reader.ReadInt64();
      LoadHourlyData(reader);
    }

    public override void Clear() 
    {
      SpiderID=-1;
      ClientIP=0;
      base.Clear ();
    }

  }

	public class ClientIPStatsItemRecord:DailyTotalStatsRecordBase
	{
		public long ClientIP;

    public override object Key
    {
      get
      {
        return ClientIP;
      }
    }

    public ClientIPStatsItemRecord()
    {
    }

    public override void Save(System.IO.BinaryWriter writer)
    {
      // Same layout as the spider record but without SpiderID. The two formats are not
      // interchangeable.
      writer.Write((int)28);
      writer.Write((long)ClientIP);
      SaveHourlyData(writer);
    }

    public override void Load(System.IO.BinaryReader reader)
    {
      int version=reader.ReadInt32();
      ClientIP=reader.ReadInt64();
      LoadHourlyData(reader);
    }

    public override void Clear() 
    {
      ClientIP=0;
      base.Clear ();
    }

  }

}
