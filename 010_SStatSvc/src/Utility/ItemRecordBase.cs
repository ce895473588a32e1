/*
 * Base for binary records; Save, Load and Clear do nothing unless a subclass overrides them.
 */
using System.IO;

namespace SStatSvc.Utility
{
    public class ItemRecordBase
    {
        protected ItemRecordBase()
        {
        }

        public virtual void Save(BinaryWriter writer)
        {
        }

        public virtual void Load(BinaryReader reader)
        {
        }

        public virtual void Clear()
        {
        }
    }
}
