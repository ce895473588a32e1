/*
 * Holds one user-agent rule: a wildcard pattern kept as a case-insensitive regex, plus the spider
 * flag, browser, version and platform tied to it. Setting pattern builds the regex, IsMatch tests
 * agent strings against it, and CompareTo orders rules longest pattern first.
 */
using System;
using System.Text.RegularExpressions;

namespace SStatSvc.Config
{
    public class UserAgentInfo : IComparable
    {
        public string pattern
        {
            get { return _pattern; }
            set
            {
                _pattern = value;
                // The backslash is doubled first, and '.' is escaped before '*' becomes '.*', so
                // no escape added here gets escaped again. For example, "Mozilla/4.0*" becomes
                // "Mozilla/4\.0.*", which matches anywhere in the agent string.
                _pattern = _pattern.Replace(@"\", @"\\");
                _pattern = _pattern.Replace(".", @"\.");
                _pattern = _pattern.Replace("$", @"\$");
                _pattern = _pattern.Replace("^", @"\^");
                _pattern = _pattern.Replace("{", @"\{");
                _pattern = _pattern.Replace("}", @"\}");
                _pattern = _pattern.Replace("[", @"\[");
                _pattern = _pattern.Replace("]", @"\]");
                _pattern = _pattern.Replace("(", @"\(");
                _pattern = _pattern.Replace(")", @"\)");
                _pattern = _pattern.Replace("|", @"\|");
                _pattern = _pattern.Replace("+", @"\+");
                _pattern = _pattern.Replace("*", ".*");
                _pattern = _pattern.Replace("?", ".");
                _rx = new Regex(_pattern, RegexOptions.IgnoreCase | RegexOptions.Compiled);
            }
        }

        private string _pattern = "";
        private Regex _rx;

        public bool isSpider;
        public string browser = "";
        public string browserversion = "";
        public string platform = "";

        public UserAgentInfo()
        { }

        public bool IsMatch(string agentString)
        {
            // The regex is built here only when pattern was never set, and the empty pattern
            // matches every string.
            if (_rx == null)
                _rx = new Regex(_pattern, RegexOptions.IgnoreCase | RegexOptions.Compiled);

            if (_rx.IsMatch(agentString))
                return true;
            else
                return false;
        }

        public int CompareTo(object obj)
        {
            UserAgentInfo x = (UserAgentInfo)obj;
            
            // Longer patterns sort first: lengths 10 and 4 give 4 - 10 = -6. Equal lengths fall
            // back to string comparison.
            if (_pattern.Length != x._pattern.Length)
                return x._pattern.Length - _pattern.Length;
            else
                return _pattern.CompareTo(x._pattern);
        }


        public UserAgentInfo ShallowCopy()
        {
            // Copies the descriptive fields only, so the copy's pattern stays empty.
            return new UserAgentInfo()
            {
                browser = this.browser,
                browserversion = this.browserversion,
                platform = this.platform,
                isSpider = this.isSpider
            };
        }
    }
}
