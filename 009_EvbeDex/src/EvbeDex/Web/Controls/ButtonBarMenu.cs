/*
 * Wraps every item of a RadMenu under one root item whose content is a ButtonBarIcon, so the whole
 * menu opens as a drop-down from that icon. OnInit builds the root from the ResourceIDGlobal and
 * ImageFile view-state values, inserts it first, then moves all other items beneath it. The
 * shadowed Items property then exposes the root's children, so items added later land in the
 * drop-down. OnPreRender calls RadHelper.Setup and sets CollapseDelay to 0 when a depth-first
 * search of the page finds any ButtonBarIcon.
 */
using System;
using System.Collections.Generic;
using Telerik.WebControls;

namespace EvbeDex.Web.Controls
{
    public class ButtonBarMenu : RadMenu
    {
        #region Public Methods

        /// <summary>
        /// The getter stores an empty string on first read, so it never returns null. OnInit reads
        /// this value only once, so it must be set before then.
        /// </summary>
        public string ResourceIDGlobal {
            get {
                if (ViewState["ButtonBarMenu_ResourceIDGlobal"] == null)
                    ViewState["ButtonBarMenu_ResourceIDGlobal"] = string.Empty;
                return (string)ViewState["ButtonBarMenu_ResourceIDGlobal"];
            }
            set { 
                ViewState["ButtonBarMenu_ResourceIDGlobal"] = value;
            }
        }

        /// <summary>
        /// This uses the same empty-string default as ResourceIDGlobal. It is also copied to the
        /// icon only during OnInit.
        /// </summary>
        public string ImageFile {
            get
            {
                if (ViewState["ButtonBarMenu_TopMostButtonImageFile"] == null)
                    ViewState["ButtonBarMenu_TopMostButtonImageFile"] = string.Empty;
                return (string)ViewState["ButtonBarMenu_TopMostButtonImageFile"];
            }
            set { ViewState["ButtonBarMenu_TopMostButtonImageFile"] = value; }
        }
        
        #endregion

        #region Overrides

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            RadHelper.Setup(this, Page);

            if (PageHasOtherButtonBarIcons())
                CollapseDelay = 0; // We don't want to slow down the other icons
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            // Add the primary modules menu root item
            RadMenuItem topMostMenuItem = new RadMenuItem();
            ButtonBarIcon buttonMenuDropDown = new ButtonBarIcon();
            buttonMenuDropDown.ResourceIDGlobal = ResourceIDGlobal;
            buttonMenuDropDown.ImageFile = ImageFile;
            // Returning false cancels the default click action of the root icon.
            buttonMenuDropDown.ClientSideScriptOnClick = "return false;";

            topMostMenuItem.Controls.Add(buttonMenuDropDown);
            base.Items.Insert(0, topMostMenuItem);

            // The loop walks backward so that removing an item does not shift indices still to be
            // visited. Inserting each item at index 0 keeps the original order: with [root, A, B],
            // B moves first, then A goes in front of it, leaving root children [A, B].
            for(int i=base.Items.Count -1; i>=0; i--)
            {
                RadMenuItem item = base.Items[i];
                if (item != topMostMenuItem)
                {
                    topMostMenuItem.Items.Insert(0, item);
                    base.Items.Remove(item);
                }
            }
        }

        public new RadMenuItemCollection Items
        {
            // This shadows the base collection so callers work on the root item's children instead
            // of the top level.
            get { return base.Items[0].Items; }
        }

        private bool PageHasOtherButtonBarIcons()
        {
           
            return FindControl<ButtonBarIcon>() != null;
        }
        public T FindControl<T>() where T : System.Web.UI.Control
        {
            return FindControl<T>(Page);
        }
        /// <summary>
        /// Each child is tested and, if it is not a T, its subtree is searched before the next
        /// sibling. The first match in document order is returned, or null when none exists.
        /// </summary>
        public static T FindControl<T>(System.Web.UI.Control startingControl) where T : System.Web.UI.Control
        {
            T returnControl = null;
            int controlCount = startingControl.Controls.Count;
            if (controlCount > 0)
            {
                for (int i = 0; i < controlCount; i++)
                {
                    System.Web.UI.Control ctl = startingControl.Controls[i];
                    if (ctl is T)
                    {
                        returnControl = startingControl.Controls[i] as T;
                        break;
                    }
                    else
                    {
                        returnControl = FindControl<T>(ctl);
                        if (returnControl != null)
                        {
                            break;
                        }
                    }
                }
            }
            return returnControl;
        }
        #endregion
    }
}
