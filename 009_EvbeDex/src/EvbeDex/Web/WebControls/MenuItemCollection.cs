using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;

namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// The menu items among a menu bar's or menu item's child controls. Adding an item adds it to
    /// the owner's controls, so items from markup and from code are one list.
    /// </summary>
    public class MenuItemCollection : IEnumerable<MenuItem>
    {
        private readonly Control _owner;

        internal MenuItemCollection(Control owner)
        {
            _owner = owner;
        }

        public int Count
        {
            get { return this.Count<MenuItem>(); }
        }

        public MenuItem this[int index]
        {
            get { return this.ElementAt(index); }
        }

        public void Add(MenuItem item)
        {
            _owner.Controls.Add(item);
        }

        public void AddRange(IEnumerable<MenuItem> items)
        {
            foreach (MenuItem item in items)
                Add(item);
        }

        public void Remove(MenuItem item)
        {
            _owner.Controls.Remove(item);
        }

        public void Clear()
        {
            foreach (MenuItem item in this.ToList())
                Remove(item);
        }

        public IEnumerator<MenuItem> GetEnumerator()
        {
            return _owner.Controls.OfType<MenuItem>().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
