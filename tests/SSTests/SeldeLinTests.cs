using System.IO;
using SeldeLin;
using Xunit;

namespace SSTests
{
    public class SeldeLinTests
    {
        [Fact]
        public void SettingsSaveAndLoadRoundTrip()
        {
            var settings = new AppSettings();
            settings.Data.BoundPort = 18080;
            settings.Data.VirtualPath = "app";
            settings.Save();

            var loaded = new AppSettings();
            loaded.Load();
            Assert.Equal(18080, loaded.Data.BoundPort);
            Assert.Equal("/app/", loaded.Data.VirtualPath);
            File.Delete(AppSettings.MapPath("Settings.json"));
        }
    }
}
