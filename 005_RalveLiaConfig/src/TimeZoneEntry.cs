/*
 * Holds one time zone's ID, its offset in minutes and two display strings, and renders them as a
 * label.
 */
namespace RalveLia.Config
{
    public class TimeZoneEntry
    {
        public int ID;
        public int MinuteOffset;
        public string GMTString;
        public string LocationString;

        public TimeZoneEntry(int IDin, int MinuteOffsetIn, string GMTStringIn, string LocationStringIn)
        {
            ID = IDin;
            MinuteOffset = MinuteOffsetIn;
            GMTString = GMTStringIn;
            LocationString = LocationStringIn;
        }
        /// <summary>
        /// For example, GMTString "GMT+01:00" and LocationString "Paris" give "(GMT+01:00) Paris";
        /// a null string formats as empty.
        /// </summary>
        public override string ToString()
        {
            return string.Format("({0}) {1}", GMTString, LocationString);
        }
    }
}
