/*
 * Renders URL and page-path cells: it replaces configured page aliases, breaks long paths so they
 * can wrap, and builds links for HTML output. GetCellValue produces the display text, while
 * RenderCell chooses the markup. Values without a leading slash are treated as absolute addresses,
 * paths are joined to the site's domain URL when one is set, and special text gets no link target.
 * Export and plain-text output skip the links and use only the display text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.Web;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Skinning;

namespace SSWeb.HelperClasses.TableRendering
{
	public class ColumnUrl : ColumnBase
	{
		/// <summary>
		/// For absolute addresses in web output, this flag selects the popup icon cell instead of a
		/// new-window link.
		/// </summary>
		readonly bool _canPopup;
		readonly Dictionary<string, string> _pathAliasDict = new Dictionary<string, string>();
		readonly string _domainUrl;

		private string _theme;
		private string Theme
		{
			// The theme is fetched once per column on first use, and only for the popup image
			// path.
			get { return _theme ?? ( _theme = SkinHelper.GetTheme() ); }
		}

		public ColumnUrl( bool canPopup, IEnumerable<PageAlias> pageAliases, string domainUrl )
		{
			_canPopup = canPopup;
			_domainUrl = domainUrl;
			foreach ( PageAlias pa in pageAliases )
			{
				string key = pa.page.Trim().ToLowerInvariant();
				_pathAliasDict[key] = pa.alias;
			}
		}

		public override void RenderHeader( StringBuilder sb )
		{
			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited )
			{
				sb.AppendFormat( "\"{0}\"", ResourceManager.GetGlobalResourceString( HeaderResourceID ).Replace( "\"", "\"\"" ).Replace( "<br>", "") );
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				HeaderValue = ResourceManager.GetGlobalResourceString( HeaderResourceID ).Replace( "<br>", " " );
				sb.AppendFormat( "{0}", HeaderValue );
				return;
			}

			sb.AppendFormat( "<th class='{0}'>{1}</th>", GetCssString( true ), ResourceManager.GetGlobalResourceString( HeaderResourceID ) );
		}

		public override void RenderCell( StringBuilder sb, int rowCounter, DataRow row )
		{
			RowCounter = rowCounter;
			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited )
			{
				sb.AppendFormat("\"{0}\"", GetCellValue(row, false).Replace("\"", "\"\""));
				return;
			}

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText )
			{
				string value = GetCellValue( row, false ).Replace( "/ ", "/" );
				sb.Append( value );
				return;
			}

			string CellValue = GetCellValue( row, true );
			bool isSpecialText = CheckForSpecialText( val( row ).ToString() );
			if ( !val( row ).ToString().StartsWith( "/" ) && !isSpecialText )
			{
				string theURL = val( row ).ToString();
				if ( theURL.IndexOf( "://" ) == -1 ) theURL = "http://" + theURL;

				if ( theURL == "http://" )
					sb.AppendFormat( "<td class='{0}'>{1}</td>\r\n", GetCssString( true ), "-" );
				else
				{
					if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml )
						sb.AppendFormat( "<td class='{0}'><div><a href='#' target='_blank' class='ReportLink'>{1}</a></div></td>\r\n", GetCssString( true ), CellValue );
					else if ( _canPopup )
						sb.AppendFormat( "<td class='{0} url'><div class='a'><a href='#' class='icon opendown'></a></div><div>{1}</div></td>\r\n", GetCssString( true ), CellValue );
					else
						sb.AppendFormat( "<td class='{0}'><div><a href='#' target='_blank' class='ReportLink'><img class=\"inline-icon\" src=\"{2}\" /></a>&nbsp;{1}</div></td>\r\n", GetCssString( true ), CellValue, WebPath.VirtualAppPath + WebPath.ThemeFolderName + "/" + Theme + "/Images/Misc/popup_page.png" );
				}
			}
			else
			{
				if ( !isSpecialText )
				{
					string theURL = val( row ).ToString();

					if ( _domainUrl.HasValue() )
					{
						theURL = _domainUrl.TrimEnd( '/' ) + "/" + val( row ).ToString().TrimStart( '/' );
						if ( theURL.IndexOf( "://" ) == -1 ) theURL = "http://" + theURL;
					}

					// HTML e-mails get a plain new-window link. Web cells get an icon link
					// carrying both the full address and the original path in relhref, each passed
					// through SanitizeForAHref.
					if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml )
						sb.AppendFormat( "<td class='{0} url'><div><a href='{2}' target='_blank' class='ReportLink'>{1}</a></div></td>\r\n", GetCssString( true ), CellValue, XSSHelper.SanitizeForAHref( theURL ) );
					else
						sb.AppendFormat( "<td class='{0} url'><div class='a'><a href='{2}' relhref='{3}' class='icon opendown'></a></div><div>{1}</div></td>\r\n",
							GetCssString( true ),
							CellValue,
							XSSHelper.SanitizeForAHref( theURL ),
							XSSHelper.SanitizeForAHref( val( row ).ToString() ) );
				}
				else
				{
					// On special text, site owners viewing the web report get a link that calls
					// the client-side SiteUrlUndefined function; everyone else sees plain text.
					if ( Renderer.DeliveryFormat == ReportDeliveryFormat.Web && Authentication.CurrentUser.IsSiteOwner )
						sb.AppendFormat( "<td class='{0}'><div><a href=\"#\" onclick='SiteUrlUndefined();' class='ReportLink'>{1}</a></div></td>\r\n", GetCssString( true ), CellValue );
					else
						sb.AppendFormat( "<td class='{0}'>{1}</td>\r\n", GetCssString( true ), CellValue );
				}
			}
		}

		public override string GetCellValue( DataRow row, bool encode )
		{
			string value;
			// Special text skips alias matching, encoding and splitting.
			bool isSpecialText = CopyValueAndCheckForSpecialText( val( row ).ToString(), out value );
			if ( !isSpecialText )
			{
				//Match for rewrites 
				string test = value.Trim().ToLowerInvariant();
				if ( _pathAliasDict.ContainsKey( test ) )
					value = _pathAliasDict[ test ];
			}

			if ( !isSpecialText & encode ) value = HttpUtility.HtmlEncode( value );
			// Splitting runs after encoding, so SplitString sees entities that it must keep whole.
			if ( !isSpecialText ) value = SplitString( value, encode );

			if ( Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited )
			{
				value = value.Replace( "</i>", "" ).Replace( "<i>", "" );
			}
			return value;
		}

		/// <summary>
		/// Split a URL string into display-able parts
		/// </summary>
		/// <param name="s"></param>
		/// <param name="encode"></param>
		/// <returns></returns>
		private static string SplitString( string s, bool encode )
		{
			// Only encoded text is split, because the zero-width space is inserted as an HTML
			// entity.
			try
			{
				//Add a zero width space character after every 20 characters if not slash or punctuation
				if ( encode )
				{
					var c = 0;
					bool first = true;
					bool inElement = false;
					var sb = new StringBuilder();

					foreach ( char t in s )
					{
						// Each slash is wrapped in a span with a break opportunity before it,
						// except when it is the first character, and it restarts the run count.
						if ( t == '/' )
						{
							if ( !first ) sb.Append( "&#8203;" );
							sb.Append( "<span class='slash'>/</span>" );
							c = 0;
						}
						else if ( t == '&' )
						{
							// An entity such as &amp; is copied whole up to its semicolon, so no
							// break lands inside it.
							inElement = true;
							sb.Append( t );
						}
						else if ( inElement )
						{
							sb.Append( t );
							if ( t == ';' )
								inElement = false;
						}
						else if ( t == '\'' || t == '"' || t == ';' || t == '#' || t == '&' )
							sb.Append( t );
						else if ( Char.IsPunctuation( t ) || t == '+' || t == '_' || t == '-' )
						{
							// Other punctuation, and the characters +, _ and -, get a break before
							// them and restart the count.
							sb.Append( "&#8203;" );
							sb.Append( t );
							c = 0;
						}
						else
						{
							// A run of plain characters gets a break before its 21st character;
							// for example, a 25-letter run breaks between letters 20 and 21.
							if ( c++ == 20 )
							{
								sb.Append( "&#8203;" );
								c = 0;
							}
							sb.Append( t );
						}
						first = false;
					}

					s = sb.ToString().Trim();
				}

				// A leading &nbsp; is dropped when more text follows it.
				if ( s.ToLower().StartsWith( "&nbsp;" ) && s.Length > 6 ) s = s.Substring( 6 );

				return s;
			}
			catch
			{
				// Any exception returns s as it stands at that point.
				return s;
			}
		}
	}
}
