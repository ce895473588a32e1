using System;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Summary description for UrlHelper.
	/// </summary>
	public class UrlHelper
	{
        /// <summary>
        /// This gets an activation url part from 0-ing which serves the
        /// activation webservice from the vendor domain
        /// </summary>
        /// <returns>a url which points the commerce service</returns>
        public static string ActivationUrl
        {
            get
            {
                // Seeded from TickCount, so two calls within the same tick produce the same host.
                Random r = new Random(Environment.TickCount);
                // Next with an upper bound of 50 gives 0 to 49, so the host ranges over a0 to a49.
                int part = r.Next(0, 50);
				string retStr = string.Format("http://a{0}.vendor.example/Activation.asmx", part);
				
                return retStr;
            }
        }

        /// <summary>
        /// This gets the secure activation url which serves the
        /// activation webservice from the vendor domain
        /// </summary>
        /// <returns>a url which points the commerce service</returns>
        public static string ActivationUrlS
        {
            get
            {
                // The secure form is a single fixed host over https.
                return "https://www.vendor.example/Billing/Services/Activation.asmx";
            }
        }
	}
}
