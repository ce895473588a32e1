using System.ComponentModel;
using System.IO;
using System.Web;
using ALSARO.WebControls.Navigation;
using Xunit;

namespace SSTests
{
    public class AlsaroMenuTests
    {
        // A page holding the menu builds the control in a request; with no ASPnetMenuLicenseKey in
        // Application state the control's licence check refuses it before any XML is read.
        [Fact]
        public void MenuStopsAtItsLicenceCheck()
        {
            HttpContext.Current = new HttpContext(new HttpRequest("menu.aspx", "http://localhost/menu.aspx", ""), new HttpResponse(new StringWriter()));
            try
            {
                Assert.Null(HttpContext.Current.Application["ASPnetMenuLicenseKey"]);
                Assert.Throws<LicenseException>(() => new ASPnetMenu());
            }
            finally
            {
                HttpContext.Current = null;
            }
        }
    }
}
