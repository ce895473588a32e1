/*
 * Shows a text cell. It substitutes a configured alias when the trimmed, lower-cased value matches
 * a page alias, and uses a not-available text when the base value is empty.
 */
using System;
using System.Collections.Generic;
using System.Data;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.TableRendering;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnString : ColumnBase
	{
		readonly Dictionary<string, string> _pathAliasDict = new Dictionary<string, string>();

		public bool UseNA { get; set; }

		public ColumnString( IEnumerable<PageAlias> pageAliases )
		{
			foreach ( PageAlias pa in pageAliases )
			{
				string key = pa.page.Trim().ToLowerInvariant();
				// A later alias for the same page overrides an earlier one.
				_pathAliasDict[ key ] = pa.alias;
			}
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			string val = base.GetCellValue( row, encode );
			if ( val.IsNullOrEmpty() )
				val = GlobalStrings.NA;
			string key = val.Trim().ToLowerInvariant();
			if ( _pathAliasDict.ContainsKey( key ) )
				val = _pathAliasDict[ key ];
			return val;
		}
	}
}
