/*
 * Holds one cell of a report row: the raw value "v", an optional formatted value "f", and optional
 * popup links and an IP address for menus. Assigning RawValue, whether from code or during JSON
 * deserialization, runs the value through a translation step before storing it. The getter
 * therefore returns the translated text, not the incoming token. The other properties are plain
 * and are left out of the JSON when null.
 */
using SmartAssembly.Attributes;
using SSWeb.HelperClasses;
using EvbeDex.Common;
using System;
using Newtonsoft.Json;
using System.Web;


namespace SSWeb.Common.HttpHandlers.JsonObjects
{
	[DoNotObfuscateType]
	[Serializable]
	public class ReportDataPoint
	{
		/// <summary>
		/// Backing store for RawValue; it holds the value exactly as the setter left it after
		/// translation.
		/// </summary>
		private string _rawValue;
		/// <summary>
		/// Include keeps "v" in the output even when it is null, so every cell carries the key.
		/// </summary>
		[JsonProperty("v", DefaultValueHandling = DefaultValueHandling.Include)]
		public string RawValue {
			get { return _rawValue; }
			set {
				// A null value skips all translation and is stored as null.
				if (value != null) {
					// Each comparison is exact, case-sensitive string equality, checked in order.
					// The first match wins, and the matched token is replaced by its GlobalStrings
					// entry. Two different tokens both map to NoUserAgent. A token that is not
					// listed here, such as a result code absent from this chain, is not translated
					// and falls through to the <BR> step.
					if (value == "41406E01F8614e7eB2AE456551D96204")
						value = GlobalStrings.BotSpider;
					else if (value == "BC64A5A6276440f6AF7830FA776D157C")
						value = GlobalStrings.NoUserAgent;
					else if (value == "32AAA9623EC348afB5AF8ECE5B7D452D")
						value = GlobalStrings.Unknown;
					else if (value == "49DF74070B8A4afc9BDEDFF2A48E5451")
						value = GlobalStrings.NoUserAgent;
					else if (value == "21C077A7A4A14016825A775187E5D0D0")
						value = GlobalStrings.NoReferrer;
					else if (value == "@ResultCode_100")
						value = GlobalStrings.ResultCode_100;
					else if (value == "@ResultCode_101")
						value = GlobalStrings.ResultCode_101;
					else if (value == "@ResultCode_200")
						value = GlobalStrings.ResultCode_200;
					else if (value == "@ResultCode_201")
						value = GlobalStrings.ResultCode_201;
					else if (value == "@ResultCode_202")
						value = GlobalStrings.ResultCode_202;
					else if (value == "@ResultCode_203")
						value = GlobalStrings.ResultCode_203;
					else if (value == "@ResultCode_204")
						value = GlobalStrings.ResultCode_204;
					else if (value == "@ResultCode_205")
						value = GlobalStrings.ResultCode_205;
					else if (value == "@ResultCode_206")
						value = GlobalStrings.ResultCode_206;
					else if (value == "@ResultCode_300")
						value = GlobalStrings.ResultCode_300;
					else if (value == "@ResultCode_301")
						value = GlobalStrings.ResultCode_301;
					else if (value == "@ResultCode_302")
						value = GlobalStrings.ResultCode_302;
					else if (value == "@ResultCode_303")
						value = GlobalStrings.ResultCode_303;
					else if (value == "@ResultCode_304")
						value = GlobalStrings.ResultCode_304;
					else if (value == "@ResultCode_305")
						value = GlobalStrings.ResultCode_305;
					else if (value == "@ResultCode_306")
						value = GlobalStrings.ResultCode_306;
					else if (value == "@ResultCode_307")
						value = GlobalStrings.ResultCode_307;
					else if (value == "@ResultCode_400")
						value = GlobalStrings.ResultCode_400;
					else if (value == "@ResultCode_401")
						value = GlobalStrings.ResultCode_401;
					else if (value == "@ResultCode_402")
						value = GlobalStrings.ResultCode_402;
					else if (value == "@ResultCode_403")
						value = GlobalStrings.ResultCode_403;
					else if (value == "@ResultCode_404")
						value = GlobalStrings.ResultCode_404;
					else if (value == "@ResultCode_405")
						value = GlobalStrings.ResultCode_405;
					else if (value == "@ResultCode_406")
						value = GlobalStrings.ResultCode_406;
					else if (value == "@ResultCode_407")
						value = GlobalStrings.ResultCode_407;
					else if (value == "@ResultCode_408")
						value = GlobalStrings.ResultCode_408;
					else if (value == "@ResultCode_409")
						value = GlobalStrings.ResultCode_409;
					else if (value == "@ResultCode_410")
						value = GlobalStrings.ResultCode_410;
					else if (value == "@ResultCode_411")
						value = GlobalStrings.ResultCode_411;
					else if (value == "@ResultCode_412")
						value = GlobalStrings.ResultCode_412;
					else if (value == "@ResultCode_413")
						value = GlobalStrings.ResultCode_413;
					else if (value == "@ResultCode_414")
						value = GlobalStrings.ResultCode_414;
					else if (value == "@ResultCode_415")
						value = GlobalStrings.ResultCode_415;
					else if (value == "@ResultCode_416")
						value = GlobalStrings.ResultCode_416;
					else if (value == "@ResultCode_417")
						value = GlobalStrings.ResultCode_417;
					else if (value == "@ResultCode_500")
						value = GlobalStrings.ResultCode_500;
					else if (value == "@ResultCode_501")
						value = GlobalStrings.ResultCode_501;
					else if (value == "@ResultCode_502")
						value = GlobalStrings.ResultCode_502;
					else if (value == "@ResultCode_503")
						value = GlobalStrings.ResultCode_503;
					else if (value == "@ResultCode_504")
						value = GlobalStrings.ResultCode_504;
					else if (value == "@ResultCode_505")
						value = GlobalStrings.ResultCode_505;
					else if (value == "@NA")
						value = GlobalStrings.NA;
					else if (value == "@NA :443")
						value = GlobalStrings.NA + " :443";
					else
						value = value.Replace("<BR>", "\r\n");
				}
				// Only values that matched no token reach the <BR> step. There each literal,
				// case-sensitive "<BR>" becomes a carriage return plus line feed, so "a<BR>b" is
				// stored as "a\r\nb". "@NA :443" is translated only in part, becoming
				// GlobalStrings.NA followed by " :443". Translated tokens never get the <BR>
				// replacement.
				_rawValue = value;
			}

		}

		/// <summary>
		/// IgnoreAndPopulate together with null-ignoring drops "f" when it is null; an empty string
		/// is still written.
		/// </summary>
		[JsonProperty("f", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string FormattedValue { get; set; }

		/// <summary>
		/// The absolute and relative popup links are each omitted from the JSON when null.
		/// </summary>
		[JsonProperty("href", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string FullUrlForPopup { get; set; }

		[JsonProperty("relhref", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
		public string RelativeUrlForPopup { get; set; }

        /// <summary>
        /// Omitted when null, like the popup links.
        /// </summary>
        [JsonProperty("menuip", DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate, NullValueHandling = NullValueHandling.Ignore)]
        public string IPAddressForPopup { get; set; }
	}
}
