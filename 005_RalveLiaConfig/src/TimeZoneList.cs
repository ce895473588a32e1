
/*
 * Builds the list of time zones from TimeZoneImporter.ImportDefaults on every call, labeling each
 * current minute offset as a GMT text, and looks one zone up by ID with a fallback to the
 * importer's default index. Two switch tables turn stored legacy values, either a whole minute
 * offset or an older zone ID, into current IDs, and any value they do not list also falls back to
 * the default.
 */
using System;
using System.Collections.Generic;
using EvbeDex.Common.Utilities.TimeZone;

namespace RalveLia.Config {
	#region TimeZoneList Class
	public class TimeZoneList {
		#region Indexing Functions

		public static int GetDefaultID() { return TimeZoneImporter.DefaultIndex; }

		/// <summary>
		/// Every zone of the time zone list, with its current offset (daylight saving included).
		/// </summary>
		public static TimeZoneEntry[] GetAll() {
			List<TimeZoneEntry> list=new List<TimeZoneEntry>();
			// The import runs anew on each call, and GetOne calls this too, so every lookup
			// rebuilds the whole list.
			foreach(EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo tz in TimeZoneImporter.ImportDefaults()) {
				int offset=tz.CurrentMinuteOffset;
				// The sign comes from the offset, hours and minutes from its absolute value: -210
				// gives 3 and 30, so GMT-03:30; 0 gives GMT+00:00.
				string gmt=string.Format("GMT{0}{1:00}:{2:00}", offset<0 ? "-" : "+", Math.Abs(offset)/60, Math.Abs(offset)%60);
				list.Add(new TimeZoneEntry(tz.Index, offset, gmt, tz.DisplayName));
			}
			return list.ToArray();
		}

		/// <summary>
		/// The zone with the ID, else the default zone.
		/// </summary>
		public static TimeZoneEntry GetOne(int id) {
			TimeZoneEntry[] all=GetAll();
			// Array.Find returns null when nothing matches, which ?? turns into the default-ID
			// search; if that zone is missing too, null is returned.
			return Array.Find(all, delegate(TimeZoneEntry e) { return e.ID==id; }) ?? Array.Find(all, delegate(TimeZoneEntry e) { return e.ID==GetDefaultID(); });
		}

		/// <summary>
		/// Only the exact minute values listed match, so -300 returns 35 while an unlisted offset
		/// such as 200 returns the default ID.
		/// </summary>
		public static int ConvertTimeZoneOffsetToNewID(int minutes) {
			switch (minutes) {
				case -720: return 0;//-12:00
				case -660: return 1;//-11:00
				case -600: return 2;//-10:00
				case -540: return 3;//-09:00
				case -480: return 4;//-08:00
				case -420: return 10;//-07:00
				case -360: return 20;//-06:00
				case -300: return 35;//-05:00
				case -240: return 50;//-04:00
				case -210: return 60;//-03:30
				case -180: return 70;//-03:00
				case -120: return 75;//-02:00
				case -60: return 83;	 //-01:00
				case 0: return 85;			 // 00:00
				case 60: return 113;		 // 01:00
				case 120: return 140;		 // 02:00
				case 180: return 155;		 // 03:00
				case 240: return 165;		 // 04:00
				case 300: return 185;		 // 05:00
				case 330: return 190;		 // 05:30
				case 345: return 193;		 // 05:45
				case 360: return 195;		 // 06:00
				case 390: return 203;		 // 06:30
				case 420: return 205;		 // 07:00
				case 480: return 210;		 // 08:00
				case 540: return 230;		 // 09:00
				case 570: return 245;		 // 09:30
				case 600: return 260;		 // 10:00
				case 660: return 280;		 // 11:00
				case 720: return 285;		 // 12:00
				case 780: return 300;		 // 13:00
				default: return TimeZoneList.GetDefaultID();
			}
		}

		/// <summary>
		/// Several old IDs share one new ID (33, 34 and 38 all give 130), so this cannot be
		/// inverted; 0, negative numbers and anything above 75 give the default ID.
		/// </summary>
		public static int ConvertOldTimeZoneIDToNewID(int oldID) {
			switch (oldID) {
				// Leading zeros as in 08 and 09 are plain decimal literals in C#, not octal.
				case 01: return 0;
				case 02: return 1;
				case 03: return 2;
				case 04: return 3;
				case 05: return 4;
				case 06: return 15;
				case 07: return 13;
				case 08: return 10;
				case 09: return 33;
				case 10: return 20;
				case 11: return 30;
				case 12: return 25;
				case 13: return 45;
				case 14: return 35;
				case 15: return 40;
				case 16: return 50;
				case 17: return 55;
				case 18: return 56;
				case 19: return 60;
				case 20: return 65;
				case 21: return 70;
				case 22: return 73;
				case 23: return 75;
				case 24: return 80;
				case 25: return 83;
				case 26: return 90;
				case 27: return 85;
				case 28: return 110;
				case 29: return 95;
				case 30: return 105;
				case 31: return 100;
				case 32: return 113;
				case 33: return 130;
				case 34: return 130;
				case 35: return 120;
				case 36: return 140;
				case 37: return 125;
				case 38: return 130;
				case 39: return 158;
				case 40: return 150;
				case 41: return 145;
				case 42: return 155;
				case 43: return 160;
				case 44: return 165;
				case 45: return 170;
				case 46: return 175;
				case 47: return 180;
				case 48: return 185;
				case 49: return 190;
				case 50: return 193;
				case 51: return 201;
				case 52: return 195;
				case 53: return 200;
				case 54: return 203;
				case 55: return 205;
				case 56: return 207;
				case 57: return 210;
				case 58: return 227;
				case 59: return 215;
				case 60: return 225;
				case 61: return 220;
				case 62: return 235;
				case 63: return 230;
				case 64: return 240;
				case 65: return 250;
				case 66: return 245;
				case 67: return 260;
				case 68: return 255;
				case 69: return 275;
				case 70: return 265;
				case 71: return 270;
				case 72: return 280;
				case 73: return 290;
				case 74: return 285;
				case 75: return 300;
				default: return TimeZoneList.GetDefaultID();
			}
		}
		#endregion
	}
	#endregion
}
