/*
 * Checks the EvbeDex licence object in three ways. The fields packed into an activation string
 * must read back, key verification must accept only intact keys, and a server that refuses
 * activation must leave the licence unactivated. The last test answers the licence's SOAP call
 * with an HttpListener on a free local port.
 */
using System;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using EvbeDex.Licensing;
using Xunit;

namespace SSTests
{
    public class LicensingTests
    {
        [Fact]
        public void LicenceReadsBackFromItsActivationString()
        {
            // An empty activation string gives a blank licence whose fields are then set. The
            // expiration date lies in the past, so the licence read back is expired.
            var licence = new License("") { CustomerEmail = "someone@example.org", ProductID = 3, ExpirationDate = new DateTime(2001, 2, 3) };

            var readBack = new License(licence.ActivationString);

            Assert.Equal("someone@example.org", readBack.CustomerEmail);
            Assert.Equal(3, readBack.ProductID);
            Assert.True(readBack.IsExpired);
            // A string that does not parse gives a blank licence rather than an exception.
            Assert.Equal("", new License("not an activation string").CustomerEmail);
        }

        [Fact]
        public void VerifyLicenseKeyTakesOnlyWellFormedKeys()
        {
            string key = License.CreateLicenseKey();
            char[] altered = key.ToCharArray();
            // Flips one character between 0 and 1, so the key keeps its length but no longer
            // verifies.
            altered[10] = altered[10] == '0' ? '1' : '0';

            Assert.True(License.VerifyLicenseKey(key));
            // Verification ignores letter case, while the altered key and the shortened key both
            // fail.
            Assert.True(License.VerifyLicenseKey(key.ToLowerInvariant()));
            Assert.False(License.VerifyLicenseKey(new string(altered)));
            Assert.False(License.VerifyLicenseKey(key.Substring(1)));
        }

        // The activation server stand-in on this machine answers every request with a SOAP fault.
        [Fact]
        public void ActivateAgainstRefusingServerLeavesLicenceUnactivated()
        {
            string url = "http://127.0.0.1:" + EvbeDexEventsFtpTests.FreePort() + "/";
            var server = new HttpListener();
            server.Prefixes.Add(url);
            server.Start();
            // Answers only the first request, with status 500 and a SOAP fault whose faultstring
            // the licence has to surface.
            Task.Run(() =>
            {
                HttpListenerContext context = server.GetContext();
                byte[] fault = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><soap:Fault><faultcode>soap:Server</faultcode><faultstring>Activation refused</faultstring></soap:Fault></soap:Body></soap:Envelope>");
                context.Response.StatusCode = 500;
                context.Response.ContentType = "text/xml; charset=utf-8";
                context.Response.OutputStream.Write(fault, 0, fault.Length);
                context.Response.Close();
            });
            try
            {
                var licence = new License("") { CustomerEmail = "someone@example.org", LicenseKey = License.CreateLicenseKey() };

                licence.Activate(url + "Activation.asmx", "password");

                Assert.True(licence.activationException);
                Assert.Equal("Activation refused", licence.activationExceptionText);
                Assert.False(licence.IsActivated);
                // A refused activation also clears the key that was set.
                Assert.Equal("", licence.LicenseKey);
            }
            finally
            {
                server.Close();
            }
        }
    }
}
