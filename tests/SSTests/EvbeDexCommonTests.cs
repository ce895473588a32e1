/*
 * Checks helpers of EvbeDex.Common and EvbeDex.Web one by one. It covers a date text format that
 * round-trips, an encoding that only the same key reverses, IPv4-to-long conversion with the first
 * octet in the low byte, and localized string lookup with markers for missing keys. The resource
 * test writes its own language file under the web app path and disposes the cached manager so the
 * next lookup rereads the folder. It then restores the thread's UI culture.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Threading;
using EvbeDex.Common;
using EvbeDex.Web;
using Xunit;

namespace SSTests
{
    public class EvbeDexCommonTests
    {
        [Fact]
        public void DateTimeHelper_FromString_ReadsBackWhatToStringWrote()
        {
            // A leap day with single-digit minutes and seconds checks that the text format pads
            // each field to two digits.
            var dt = new DateTime(2024, 2, 29, 23, 5, 9);
            string text = DateTimeHelper.ToString(dt);

            Assert.Equal("2024-02-29 23:05:09", text);
            Assert.Equal(dt, DateTimeHelper.FromString(text));
        }

        [Fact]
        public void CryptographyHelper_DecodesWithTheSameKeyOnly()
        {
            // The way CopyFile authenticates a copy: the sender encodes with a key from the file
            // date, the receiver decodes with the same key.
            var sender = new CryptographyHelper(0);
            sender.SetKey("01312024 test key");
            string encoded = sender.EncodeToBase64("/data/site1/log.txt");

            var receiver = new CryptographyHelper(0);
            receiver.SetKey("01312024 test key");
            Assert.Equal("/data/site1/log.txt", receiver.DecodeFromBase64(encoded));
            // The static overload takes the key directly and gives the same text as the instance.
            Assert.Equal("/data/site1/log.txt", CryptographyHelper.DecodeFromBase64(0, "01312024 test key", encoded));

            var other = new CryptographyHelper(0);
            other.SetKey("02012024 test key");
            string wrong;
            // A wrong key may throw CryptographicException or yield other text. Both count as
            // failure, with null standing for the throw.
            try { wrong = other.DecodeFromBase64(encoded); }
            catch (CryptographicException) { wrong = null; }
            Assert.NotEqual("/data/site1/log.txt", wrong);
        }

        [Fact]
        public void ConvertHelper_IPToLong_GivesNetworkOrder()
        {
            long ip = ConvertHelper.IPToLong(IPAddress.Parse("1.2.3.4"));
            Assert.Equal(0x04030201L, ip);

            // The byte swap SiteSettings applies to compare address ranges.
            long swapped = ((ip & 0xFF) << 24) | ((ip & 0xFF00) << 8) | ((ip & 0xFF0000) >> 8) | ((ip & 0xFF000000) >> 24);
            Assert.Equal(0x01020304L, swapped);
            Assert.Equal(0xC0A80001L, ConvertHelper.IPToLong(IPAddress.Parse("1.0.168.192")));
            // An IPv6 address gives 0.
            Assert.Equal(0L, ConvertHelper.IPToLong(IPAddress.Parse("2001:db8::1")));
        }

        [Fact]
        public void ResourceManager_FindsPresentKeyAndMarksMissingKey()
        {
            // A language of its own, so that other tests' "en" texts do not interfere.
            string folder = Path.Combine(WebPath.PhysicalAppPath, "Skins", "_languages");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "af.xml"),
                "<root><data name=\"EvbeDexCommonTests_Present\">Teenwoordig</data><data name=\"EvbeDexCommonTests_None\">-NONE-</data></root>");
            ResourceManager.MRM.Dispose(); // the next use reads the folder again

            CultureInfo saved = Thread.CurrentThread.CurrentUICulture;
            // The af-ZA culture is expected to pick up af.xml, written above.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("af-ZA");
            try
            {
                // The key is given in lower case and still found, so the lookup ignores case.
                Assert.Equal("Teenwoordig", ResourceManager.GetGlobalResourceString("evbedexcommontests_present"));
                // A stored value of -NONE- reads as an empty string.
                Assert.Equal("", ResourceManager.GetGlobalResourceString("EvbeDexCommonTests_None"));
                // A missing key comes back in brackets inside red font markup, while the NoReplace
                // variant returns the bare key.
                Assert.Equal("<font color=red>[EvbeDexCommonTests_Missing]</font>", ResourceManager.GetGlobalResourceString("EvbeDexCommonTests_Missing"));
                Assert.Equal("EvbeDexCommonTests_Missing", ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("EvbeDexCommonTests_Missing"));
            }
            finally
            {
                Thread.CurrentThread.CurrentUICulture = saved;
            }
        }
    }
}
