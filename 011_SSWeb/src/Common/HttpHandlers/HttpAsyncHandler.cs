/*
 * Adapts a task-returning request method to ASP.NET's begin/end asynchronous handler pattern and
 * to its synchronous call. Both paths get the task from the subclass's ProcessRequestAsync, start
 * it if it came back unstarted, then return it as the IAsyncResult or block on it.
 */
using System;
using System.Threading.Tasks;
using System.Web;

namespace SSWeb.Common.HttpHandlers
{
    public abstract class HttpAsyncHandler : IHttpAsyncHandler
    {
        protected abstract Task ProcessRequestAsync(HttpContext context);

        public abstract bool IsReusable { get; }

        public IAsyncResult BeginProcessRequest(HttpContext context, AsyncCallback callback, object extraData)
        {
            if (callback == null)
            {
                throw new ArgumentNullException("callback");
            }

            Task generated = CreateTask(context);
            // The continuation passes the task itself to callback, and the same task reaches
            // EndProcessRequest.
            generated.ContinueWith(task1 => callback(task1));
            // Only a task still in Created status may be started; Start on an already running task
            // throws.
            if (generated.Status == TaskStatus.Created)
            {
                generated.Start();
            }

            return generated;
        }

        public void EndProcessRequest(IAsyncResult result)
        {
            Task toReturn = result as Task;
            // If the task faulted, Wait rethrows its exception wrapped in an AggregateException.
            toReturn.Wait();
            toReturn.Dispose();
        }

        void IHttpHandler.ProcessRequest(HttpContext context)
        {
            Task requestTask = CreateTask(context);
            // Unstarted tasks run on the calling thread, while running ones are waited on.
            if (requestTask.Status == TaskStatus.Created)
            {
                requestTask.RunSynchronously();
            }
            else
            {
                requestTask.Wait();
            }
        }

        private Task CreateTask(HttpContext context)
        {
            Task toReturn = ProcessRequestAsync(context);
            if (toReturn == null)
                throw new InvalidOperationException("ProcessRequestAsync must return a Task");
            return toReturn;
        }
    }
}
