/*
 * Registers Web API routing at startup. Attribute routes come first, then the batch endpoint at
 * api/batch, then the conventional api/{controller}/{id} route named DefaultApi that
 * SitesController uses for Location links. The browser-friendly JSON formatter is added last.
 */
using System.Net.Http.Formatting;
using System.Web.Http;


namespace SSWeb.Controllers.Startup
{
    public static class WebApiConfig
    {
        public static void Register(HttpConfiguration config)
        {
            var server = GlobalConfiguration.DefaultServer;

            // Web API routes
            config.MapHttpAttributeRoutes();

            config.Routes.MapHttpBatchRoute(
                routeName: "batch",
                routeTemplate: "api/batch",
                batchHandler: new System.Web.Http.Batch.DefaultHttpBatchHandler(server)
            );

            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}/{id}",
                defaults: new { id = RouteParameter.Optional }
            );

            config.Formatters.Add(new BrowserJsonFormatter());
        }
    }
}
