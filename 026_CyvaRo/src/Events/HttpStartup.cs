/*
 * Hosts Web API on the route api/{controller}, with Event as the default controller, so a bare api
 * path reaches EventController.
 */
namespace CyvaRo.Events
{
    using System.Web.Http;
    using global::Owin;

    public class HttpStartup
    {
        public void Configuration(IAppBuilder appBuilder)
        {
            var cfg = new HttpConfiguration();
            cfg.Routes.MapHttpRoute("DefaultApi", "api/{controller}",
                new { controller = "Event" });

            appBuilder.UseWebApi(cfg);
        }
    }
}
