/*
 * Stops a Web API action with 400 Bad Request, carrying the model-state errors, whenever binding
 * or validation left the state invalid, so the action body never runs.
 */
using System.Net;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;


namespace SSWeb.Controllers.Filters
{
    public class ValidationResponseFilter : ActionFilterAttribute
    {
        public override void OnActionExecuting(HttpActionContext actionContext)
        {
            if (!actionContext.ModelState.IsValid)
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.BadRequest, actionContext.ModelState);
            }
        }
    }
}
