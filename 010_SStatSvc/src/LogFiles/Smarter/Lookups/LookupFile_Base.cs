using System;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    /// <summary>
    /// A lookup kept in a file per day or per month. Moving Day into another file saves the
    /// changes of the one held (for a lookup that writes) and loads the other; DateTime.MinValue
    /// saves and empties it.
    /// </summary>
    public abstract class LookupFile_Base : LookupBase
    {
        /// <summary>
        /// Held while a lookup file is read or written, so no reader sees a file half written.
        /// </summary>
        protected static object LookupLocker = new object();

        protected StandardHeader Header = new StandardHeader("", 101);
        protected string FileNameId = "";
        public SiteSettings details;
        protected LookupFileStoreMethod storeMode;
        protected LookupFileAccessMethod accessMode;
        protected int lastId = 0;

        protected LookupFile_Base(LookupFileStoreMethod storeModeIn, LookupFileAccessMethod accessModeIn, SiteSettings detailsIn)
        {
            storeMode = storeModeIn;
            accessMode = accessModeIn;
            details = detailsIn;
        }

        /// <summary>
        /// The id for a new value: one above the highest id held.
        /// </summary>
        protected int NextId
        {
            get { return ++lastId; }
        }

        public override DateTime Day
        {
            get { return day; }
            set
            {
                if (day != DateTime.MinValue && value != DateTime.MinValue && InSameFile(day, value))
                {
                    day = value;
                    return;
                }
                if (day == DateTime.MinValue && value == DateTime.MinValue)
                    return;
                if (day != DateTime.MinValue && accessMode == LookupFileAccessMethod.Write)
                    Save();
                day = value;
                if (day != DateTime.MinValue)
                    Load();
                else
                    Clear();
            }
        }

        /// <summary>
        /// True when both times are kept in the same file.
        /// </summary>
        protected virtual bool InSameFile(DateTime dt1, DateTime dt2)
        {
            if (storeMode == LookupFileStoreMethod.Daily)
                return dt1.Date == dt2.Date;
            return dt1.Year == dt2.Year && dt1.Month == dt2.Month;
        }

        public override void Dispose()
        {
            Day = DateTime.MinValue;
        }

        protected abstract void Save();
        protected abstract void Load();
        protected abstract void Clear();
    }
}
