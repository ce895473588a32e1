/*
 * Holds a country code, country name and region as three public strings, filled together by the
 * three-argument constructor and read back through plain getters.
 */
using EvbeDex.Common;

using RalveLia.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

using SStatSvc.Config;
using SStatSvc.Stats;

using SStatSvc.Communication;


namespace SStatSvc.Geo {
    public class Region {

        /// <summary>
        /// Public, so code can also read or change it without going through the getters.
        /// </summary>
        public string countryCode;
        public string countryName;
        public string region;

        /// <summary>
        /// Leaves all three fields null until they are assigned directly.
        /// </summary>
        public Region() {
        }

        public Region(string countryCode, string countryName, string region) {
            this.countryCode = countryCode;
            this.countryName = countryName;
            this.region = region;

        }

        public string getcountryCode() {
            return countryCode;
        }

        public string getcountryName() {
            return countryName;
        }

        public string getregion() {
            return region;
        }



    }
}
