/*
 * Describes one category of a category bar: its caption, picture index, group, tag, colors and the
 * client object that supplies its content. Enabled, active and visible states are bits in one
 * flags field. Changing visibility or activity marks the owner's layout as pending. Replacing the
 * client of the selected category collapses the old client and reactivates the new one. The
 * explicit interface members let the bar's UI framework read titles and links and run commands.
 * Enumeration is handed to the client.
 */
using System;
using System.Drawing;
using DravoTec.WinForms.CategBar.Internal;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.CategBar
{
    public sealed class Category: System.Collections.IEnumerable, IUIObject, IScrollBarContainer
    {
        #region "CONSTANTS"
        /// <summary>
        /// Bit values combined in the flags field, so several states can be set at once.
        /// </summary>
        [Flags()]
        internal enum CategoryState
        {
            Active2    = 0x0001,
            Enabled2   = 0x0002,
            Visible2   = 0x0004
        }
        #endregion

        #region "FIELDS"
        internal ColorButton          colorButton;
        internal string               text;
        internal ICategory            client;
        internal object               tag;
        /// <summary>
        /// -1 is the starting picture index of a new category.
        /// </summary>
        internal int                  picture    = -1;
        internal CategoryBar          owner;
        internal CategoryState        flags;
        internal int                  group;  // GROUPING
        internal int                  order;
        internal Rectangle            bounds;
        /// <summary>
        /// Same object as the client when the client implements the mouse interface, otherwise
        /// null; kept in step by the Client setter.
        /// </summary>
        internal IDockableBarMouse    mouseHandler;
        internal Size                 size;
        #endregion

        #region CREATORS
        internal Category( CategoryBar categBar)
        {
            owner = categBar;
            // New categories start enabled and visible but not active.
            flags = CategoryState.Enabled2 | CategoryState.Visible2;
        }
        #endregion

        #region "PUBLIC PROPERTIES"
        public ColorButton Colors
        {
            get
            {
                // Created lazily, so the getter never returns null and a category never read for
                // colors keeps none.
                if (colorButton == null)
                    colorButton = new ColorButton();
                return colorButton;
            }
        }
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                text = value;
            }
        }
        public ICategory Client
        {
            get
            {
                return client;
            }
            set
            {
                // Replacement handling applies only when this category is the owner's selected one
                // and already has a client.
                bool replaced = false;
                if (owner != null && owner.SelectedCategory == this && client != null)
                {
                    replaced = true;
                    // The outgoing client is marked Replaced before the field is overwritten, so
                    // the bar acts on the old client.
                    owner.SetCategoryState(this, CategoryStates.Replaced, false);
                }
                client = value;
                // Recomputed on every set, so a client without mouse support clears any earlier
                // handler.
                mouseHandler = value as IDockableBarMouse;
                // Only a non-null new client is told which category owns it.
                if (client != null)
                    client.Category = this;
                // Reactivation is marked as Active and Added so the new client is created and
                // shown in place of the one just replaced; a null client leaves it collapsed.
                if (replaced && client != null)
                    owner.SetCategoryStateAndRedraw(this, CategoryStates.Active | CategoryStates.Added, false);
            }
        }
        public object Tag
        {
            get
            {
                return tag;
            }
            set
            {
                tag = value;
            }
        }
        public int Picture
        {
            get
            {
                return picture;
            }
            set
            {
                picture = value;
            }
        }
        // GROUPING
        public int Group
        {
            get
            {
                return group;
            }
            set
            {
                group = value;
            }
        }
        public bool Enabled
        {
            get
            {
                return (flags & CategoryState.Enabled2) != 0;
            }
            set
            {
                if (value)
                    flags |= CategoryState.Enabled2;
                else
                    flags &= ~CategoryState.Enabled2;
            }
        }
        public bool Active
        {
            get
            {
                return (flags & CategoryState.Active2) != 0;
            }
            set
            {
                if (value)
                    flags |= CategoryState.Active2;
                else
                    flags &= ~CategoryState.Active2;
                // Only flags a layout pass; unlike Visible, no redraw is requested here.
                if (owner != null)
                    owner.Flags |= CategoryBar.BarFlags.LayoutPending;
            }
        }
        public bool Visible
        {
            get
            {
                return (flags & CategoryState.Visible2) != 0;
            }
            set
            {
                if (value)
                    flags |= CategoryState.Visible2;
                else
                    flags &= ~CategoryState.Visible2;
                // Hiding or showing needs a layout pass, a state update with no state bits, and an
                // immediate redraw, in that order.
                if (owner != null)
                {
                    owner.Flags |= CategoryBar.BarFlags.LayoutPending;
                    owner.SetCategoryState(this,0,false);
                    owner.RedrawBar();
                }
            }
        }
        #endregion

        #region "IENUMERABLE IMPLEMENTATION"
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            // Enumeration is delegated entirely to the current client.
            return client.GetEnumerator();
        }
        #endregion

        #region IUIObject Members
        int IUIObject.GetCommandMenu()
        {
            return -1;
        }

        void IUIObject.OnCommandEvent(object sender, CommandsEventArgs e, ref bool handled)
        {
            // The command id -1 matches the value GetCommandMenu returns; it activates this
            // category by its current index in the owner's collection.
            if (e.nID == -1)
            {
                owner.ActivateCategory(owner.Categories.IndexOf(this), false, true);
                handled = true;
            }
        }

        string IUIObject.GetString(UIString what)
        {
            switch (what)
            {
                case UIString.D_TITLE:
                    return text;

                case UIString.D_LINK:
                    {
                        // The link text is "C," followed by the category's index, e.g. "C,2" for
                        // the third category; a category not in the collection gives "C,-1".
                        return "C," + owner.Categories.IndexOf(this).ToString();
                    }
            }
            return null;
        }

        object IUIObject.GetValue(UIValue what)
        {
            switch (what)
            {
                case UIValue.D_LINK:
                    {
                        Link l = new Link();
                        // The link is bound to this category and to the owner bar's link host, and
                        // set to post back.
                        l.Init(this, ((ICategoryBar)owner).LinkHost, true);
                        l.PostBack = true;
                        return l;
                    }

                case UIValue.P_OWNEREXT:
                    return ((ICategoryBar)owner).OwnerExtension;
            }
            return null;
        }

        bool IUIObject.MouseTrack(int x, int y)
        {
            return false;
        }
        #endregion

        #region IHitTestElement Members
        object IHitTestElement.ContextData
        {
            get
            {
                return null;
            }
        }
        HitType IHitTestElement.HitType
        {
            get
            {
                return HitType.Category;
            }
        }
        #endregion

        #region IScrollBarContainer Members
        void IScrollBarContainer.UpdateScrollPosition(SysaVo.WinForms.Internal.EmbeddedScrollBar sb)
        {
        }
        #endregion
    }
}
