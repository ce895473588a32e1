/*
 * Orders values for sorting by one of three fields, picked by flags: index, stringVal or the long
 * val.
 */
using System;
using SStatSvc.Config;

namespace SStatSvc.Communication
{
	public class SortableIndexValue : IComparable
	{
		public int index;
		public long val;
		public bool isDesc;
		public bool compIndex;
		public bool compString;
		public string stringVal = "";
		public string keyName = "";

		public SortableIndexValue(int indexIn,long valIn)
		{
			index = indexIn;
			val = valIn;
		}
		/// <summary>
		/// compIndex takes precedence over compString, and with neither set val decides; isDesc
		/// flips the sign, so vals 3 and 7 compare as -1 ascending and 1 descending.
		/// </summary>
		public int CompareTo(object a)
		{
			if(compIndex)
			{
				return (isDesc ? -1 : 1) * index.CompareTo(((SortableIndexValue)a).index);
			}
			else if(compString)
			{
				return (isDesc ? -1 : 1) * stringVal.CompareTo(((SortableIndexValue)a).stringVal);
			}
			else
			{
				return (isDesc ? -1 : 1) * val.CompareTo(((SortableIndexValue)a).val);
			}
			
		}
	}
}
