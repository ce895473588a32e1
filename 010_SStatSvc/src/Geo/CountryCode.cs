using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Globalization;

namespace SStatSvc.Geo
{
    /// <summary>
    /// Very simple utility class for converting the two character iso country code to the country name.
    /// </summary>
    public class CountryCode
    {
        public static Hashtable codelist;

       private CountryCode()
        { 
        }
             
        /// <summary>
        /// Converts specified two char country code to the country name.
        /// </summary>
        /// <param name="country">two char ISO country code.</param>
        /// <returns>country name</returns>
        public static string Lookup(string country)
        {
            // The table loads lazily on the first lookup. If loading fails, the table stays empty
            // and every lookup returns "N/A".
            if(codelist == null)
            {
                Load();
            }
            
            // Keys are stored upper-cased with the invariant culture, so matching ignores case.
            // Longer inputs are cut to two characters, so "usa" looks up "US".
            string c = country.ToUpper(CultureInfo.InvariantCulture);
            if (c.Length > 2)
                c = c.Substring(0, 2);

            Object o = codelist[c];
            if(o == null)
                return "N/A";

            return (string)o;
        }

        private static void Load()
        {
           try
           {          
                codelist = new Hashtable();
                string line;
                // The code file is read from the folder that holds this assembly, not from the
                // working directory.
                string sLocation = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GeoIPCountryCodes.txt");
                StreamReader stream = new StreamReader(sLocation);
            
                while ((line = stream.ReadLine()) != null)
                {
                    // The line is split at the first comma only, so country names that contain
                    // commas stay whole.
                    string[] lineSplit = line.Split(new char[] {','}, 2);
                    if (lineSplit.Length == 2)
                    {
                        string countryCode = lineSplit[0].Trim().ToUpper(CultureInfo.InvariantCulture);
                        string countryName = lineSplit[1].Trim();
                        // remove quotes from quoted country strings
                        if (countryName.StartsWith("\"") && countryName.EndsWith("\"") && countryName.Length > 2)
                            countryName = countryName.Substring(1, countryName.Length - 2);
                        // When a code appears more than once, the last line in the file wins.
                        codelist[countryCode] = countryName;
                    }
                }

                stream.Close();
            }
            catch (Exception ex)
            {
                Utility.Log.Trace(ex);
            }
        }
    }
}
