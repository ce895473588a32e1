using System;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    /// <summary>
    /// Base of the lookups that turn logged text into ids: each is set to the day whose values it
    /// serves.
    /// </summary>
    public class LookupBase : IDisposable
    {
        protected DateTime day = DateTime.MinValue;

        public virtual DateTime Day
        {
            get { return day; }
            set { day = value; }
        }

        public virtual void Dispose()
        {
        }
    }
}
