/*
 * Shows a scrollable list of items inside a category bar, lays the items out in rows, paints them,
 * and turns mouse input into hover highlights, selection, check toggles and click notifications
 * for the owning bar. The bar first calls Activate to attach itself. Setting Bounds then
 * recomputes the metrics, the item layout and the scroll bar, and Paint draws the scroll bar and
 * the rows starting at scrollPosition. Mouse down records pressedIndex and captures the mouse.
 * Mouse move updates the cursor and the hot row, and mouse up sends an event only when the release
 * lands on the pressed item. PaintState carries the geometry, flags and row height shared by
 * layout, hit testing and painting, and many paths use categoryBar, so Activate must run before
 * painting or mouse handling.
 */
namespace DravoTec.WinForms.CategBar
{
    using DravoTec.WinForms;
    using DravoTec.WinForms.CategBar.Internal;
    using SysaVo.WinForms.Internal;
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Represents a list of items categories bar.
    /// </summary>
    public class CategoryList : ICategory, IAmbientNotification, IScrollBarContainer, IDockableBarMouse
    {
        /// <summary>
        /// Shared by every instance and created lazily by the Font getter, only when neither an own
        /// font nor an attached bar supplies one.
        /// </summary>
        internal static Font DefaultFont;
        /// <summary>
        /// Loaded once by the static constructor and shared by all lists.
        /// </summary>
        internal static Bitmap CheckBitmap;
        private Image imageBig;
        private Image imageSmall;
        private CategoryItems items;
        internal ICategoryBar categoryBar;
        private Font font;
        /// <summary>
        /// Holds the item rectangle, row height, gap, state bits and paint flags, and is passed to
        /// each item when laying out, hit testing and painting.
        /// </summary>
        internal CategoryPaint PaintState;
        /// <summary>
        /// Built from ImageSmall. While null, GetIconPaint falls back to the bar's small icon
        /// painter.
        /// </summary>
        private IUIPaint smallPaint;
        private IUIPaint bigPaint;
        /// <summary>
        /// -1 means no item is selected.
        /// </summary>
        private int selectedIndex;
        private Category ownerCategory;
        private Category category;
        private EmbeddedScrollBar scrollBar;
        /// <summary>
        /// Index of the first visible item, not a pixel offset. CalcScrollBar clamps it to
        /// maxScrollPosition.
        /// </summary>
        private int scrollPosition;
        private int maxScrollPosition;
        /// <summary>
        /// Visible height divided by total content height, passed to the scroll bar when it is
        /// initialized.
        /// </summary>
        private double scrollRatio;
        private Color darkColor;
        private Color insideColor;
        /// <summary>
        /// Copy of PaintState.RowHeight, refreshed by RecalculateMetrics.
        /// </summary>
        internal int ItemHeight;
        /// <summary>
        /// Top of the current hot row, kept so SetHotItem can repaint that row without its
        /// highlight when the hover moves.
        /// </summary>
        private int hotPosition;
        /// <summary>
        /// Set on mouse down when releasing on the same item should toggle its check state instead
        /// of sending a plain selection event.
        /// </summary>
        private bool checkPressed;
        private ColorButton buttonColors;
        /// <summary>
        /// -1 while no press is in progress. It is set by mouse down and cleared by mouse up.
        /// </summary>
        private int pressedIndex = -1;
        private int hotIndex = -1;


        static CategoryList()
        {
            // The bitmap is read from a manifest resource resolved relative to the namespace of
            // CategoryList, and white pixels become transparent.
            CheckBitmap = new Bitmap(typeof(CategoryList), "Check.bmp");
            CheckBitmap.MakeTransparent(Color.White);
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="CategoryList"/> class.
        /// </summary>
        public CategoryList()
            : this(null)
        {
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="CategoryList"/> class.
        /// </summary>
        /// <param name="category">The <see cref="Category"/> for which this class associate as item data.</param>
        public CategoryList(Category category)
        {
            // New lists start in IconView mode with blue link text, no selection, and an inactive
            // embedded scroll bar.
            items = new CategoryItems(this);
            PaintState = new CategoryPaint(this, CategoryListMode.IconView);
            PaintState.LinkColor = Color.Blue;
            selectedIndex = -1;
            scrollBar = new EmbeddedScrollBar(this);
            // Exposed by the Category property. It is separate from ownerCategory, which the bar
            // assigns through ICategory.Category.
            this.category = category;
        }



        /// <summary>
        /// Gets or sets the large images.
        /// </summary>
        /// <value>The large images.</value>
        public Image ImageBig
        {
            get
            {
                return imageBig;
            }
            set
            {
                imageBig = value;
                // A painter is created only while none exists, from the first non-null image
                // assigned, with a 32 by 32 size.
                if (null == bigPaint)
                {
                    if(null != imageBig)
                    {
                        bigPaint = new SysaVo.WinForms.Internal.PaintXP();
                        bigPaint.SetImage(imageBig, 32, 32);
                    }
                }
            }
        }


        /// <summary>
        /// Gets or sets the small images.
        /// </summary>
        /// <value>The small images.</value>
        public Image ImageSmall
        {
            get
            {
                return imageSmall;
            }
            set
            {
                imageSmall = value;
                // A painter is created only while none exists, from the first non-null image
                // assigned, with a 16 by 16 size.
                if (null == smallPaint)
                {
                    if (null != imageSmall)
                    {
                        smallPaint = new SysaVo.WinForms.Internal.PaintXP();
                        smallPaint.SetImage(imageSmall, 16, 16);
                    }
                }
                // Clearing the image removes the Icon paint flag so rows draw no small icon.
                // Assigning an image does not set the flag back here.
                if (null == imageSmall)
                {
                    PaintState.CurrentPaintFlags &= ~CategoryPaint.PaintFlags.Icon;
                }
            }
        }


        /// <summary>
        /// Gets or sets the font used to display text.
        /// </summary>
        /// <value>The font used to display text.</value>
        public Font Font
        {
            get
            {
                // Resolution order: the explicitly set font, then the attached bar's font, then
                // the shared Arial 8 default.
                if(null != font)
                {
                    return font;
                }
                if(categoryBar != null)
                {
                    return categoryBar.Font;
                }
                if(null == DefaultFont)
                {
                    DefaultFont = new Font("Arial", 8);
                }
                return DefaultFont;
            }
            set
            {
                font = value;
            }
        }


        /// <summary>
        /// Gets the collection of <see cref="CategoryItem"/> objects in this list.
        /// </summary>
        public CategoryItems Items
        {
            get
            {
                return items;
            }
        }


        /// <summary>
        /// Gets or sets the buttons layout mode in this list.
        /// </summary>
        public CategoryListMode Mode
        {
            get
            {
                return PaintState.CurrentMode;
            }
            set
            {
                // The getter reads CurrentMode while the setter writes Mode. No recalculation or
                // repaint is requested here.
                PaintState.Mode = value;
            }
        }


        /// <summary>
        /// Gets or sets the gap between the large icon and text of the items in the list.
        /// </summary>
        public int InterIconGap
        {
            get
            {
                return PaintState.ItemGap;
            }
            set
            {
                PaintState.ItemGap = value;
                // Layout is reset and recomputed, and the list area is invalidated only when a bar
                // is attached.
                Recalculate(true, categoryBar != null, true);
            }
        }


        /// <summary>
        /// Gets or sets the background color of this category.
        /// </summary>
        public Color BackColor
        {
            get
            {
                // An empty background color falls back to the bar's InsideColor, which requires an
                // attached bar.
                if(PaintState.BackgroundColor.IsEmpty)
                {
                    return categoryBar.InsideColor;
                }
                return PaintState.BackgroundColor;
            }
            set
            {
                PaintState.BackgroundColor = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the selected category will be shown highlighted.
        /// </summary>
        public bool ShowSelected
        {
            get
            {
                return 0 != (PaintState.StateBits & CategoryPaint.Flags.ShowSelected);
            }
            set
            {
                if (value)
                {
                    PaintState.StateBits |= CategoryPaint.Flags.ShowSelected;
                }
                else
                {
                    PaintState.StateBits &= ~CategoryPaint.Flags.ShowSelected;
                }
            }
        }


        /// <summary>
        /// Gets or sets a value indicating whether the selected category will be highlighted over the whole row.
        /// </summary>
        public bool ShowFullRow
        {
            get
            {
                return 0 != (PaintState.StateBits & CategoryPaint.Flags.FullRow);
            }
            set
            {
                if (value)
                {
                    PaintState.StateBits |= CategoryPaint.Flags.FullRow;
                }
                else
                {
                    PaintState.StateBits &= ~CategoryPaint.Flags.FullRow;
                }
            }
        }


        /// <summary>
        /// Gets or sets a value indicating whether text will be drawn as a Hyperlink when the mouse pointer is over it.
        /// </summary>
        public bool ShowTextLink
        {
            get
            {
                return 0 != (PaintState.StateBits & CategoryPaint.Flags.LinkText);
            }
            set
            {
                if (value)
                {
                    PaintState.StateBits |= CategoryPaint.Flags.LinkText;
                }
                else
                {
                    PaintState.StateBits &= ~CategoryPaint.Flags.LinkText;
                }
            }
        }


        /// <summary>
        /// Gets or sets the index of the selected category.
        /// </summary>
        public int SelectedIndex
        {
            get
            {
                return selectedIndex;
            }
            set
            {
                // Indexes at or beyond Count are ignored, and -1 clears the selection.
                // SetSelection also refuses items without the Selectable flag, and its result is
                // discarded here, so such an assignment has no effect.
                if (value >= items.Count)
                {
                    return;
                }
                SetSelection(value);
            }
        }


        /// <summary>
        /// Gets the <see cref="CategoryBar"/> that displays this <see cref="CategoryList"/>.
        /// </summary>
        [Browsable(false)]
        public ICategoryBar CategoryBar
        {
            get
            {
                return categoryBar;
            }
        }


        /// <summary>
        /// Gets the <see cref="Category"/> associated with this category list.
        /// </summary>
        public Category Category
        {
            get
            {
                return this.category;
            }
        }


        /// <summary>
        /// Gets or sets the index of the topmost track bar item.
        /// </summary>
        public int ScrollPosition
        {
            get
            {
                return scrollPosition;
            }
            set
            {
                // The value is stored and forwarded to the scroll bar. No repaint is requested
                // here.
                scrollPosition = value;
                scrollBar.Position = scrollPosition;
            }
        }


        void ICategory.Activate(ICategoryBar owner, CategoryStates state, bool enabled)
        {
            categoryBar = owner;
            // A newly added list is marked Dirty so its layout is rebuilt before it is next used.
            if ((CategoryStates.Added & state) != 0)
            {
                PaintState.StateBits |= CategoryPaint.Flags.Dirty;
            }
        }

        private void PaintItems(IGraphicsEx gr, Rectangle rect)
        {
            // Rows start one ItemGap below the top. Each item's Paint returns the height it used,
            // which moves the next row down.
            Point location = new Point(rect.Left, rect.Top + PaintState.ItemGap);
            int count = items.Count;
            // Painting is clipped to ClipBounds so rows never draw under the scroll bar strip.
            // BeginPaint is paired with the EndPaint below.
            PaintState.BeginPaint(gr, this, ClipBounds);
            int i = scrollPosition;
            while (i < count)
            {
                location.Y += items[i].Paint(gr, location, i, false, PaintState, buttonColors, PaintState.CurrentPaintFlags);
                // The check runs after painting, so a row that starts inside the area is drawn
                // even when it runs past the bottom. For example, with top 0, gap 2, rows of 20
                // and bottom 50, rows at 2, 22 and 42 are drawn, then Y becomes 62 and the loop
                // stops.
                if (location.Y > rect.Bottom)
                {
                    break;
                }
                i++;
            }
            PaintState.EndPaint(gr);
        }

        void ICategory.Paint(IGraphicsEx gr, Rectangle rect, ColorButton colors)
        {
            // A pending recalculation is done before drawing so row heights and scroll limits
            // match the current state.
            if (PaintState.NeedsRecalc)
            {
                Recalculate(true, false, true);
            }
            insideColor = colors.Inside;
            if (insideColor.IsEmpty)
            {
                // An empty inside color from the bar's colors falls back to the bar's BackColor,
                // used as the scroll bar background.
                insideColor = categoryBar.BackColor;
            }
            darkColor = colors.Dark;
            // Stored for PaintItems. Hover repaints in PaintItem read categoryBar.Colors instead.
            buttonColors = colors;
            // PaintScrollBar does not change rect, so items receive the full rectangle and rely on
            // ClipBounds to stay clear of the scroll bar.
            this.PaintScrollBar(gr, ref rect);
            this.PaintItems(gr, rect);
        }


        void ICategory.UpdateSize()
        {
            if (PaintState.NeedsRecalc)
            {
                Recalculate(true, false, true);
            }
        }


        Rectangle ICategory.Bounds
        {
            get
            {
                return PaintState.ItemRect;
            }
            set
            {
                PaintState.ItemRect = value;
                // With horizontally centered text or image, a new width moves item content, so the
                // list is marked Dirty.
                if ((PaintState.StateBits & (CategoryPaint.Flags.TextCenterX | CategoryPaint.Flags.ImgCenterX)) != 0)
                {
                    PaintState.StateBits |= CategoryPaint.Flags.Dirty;
                }
                // Metrics come before items because item layout uses the row height. The scroll
                // bar is updated before ClipBounds is read, because ClipBounds depends on whether
                // the scroll bar is active.
                RecalculateMetrics(true);
                RecalculateItems(true);
                UpdateScrollBar();
                PaintState.PaintBounds = ClipBounds;
            }
        }

        private Rectangle ClipBounds
        {
            get
            {
                // Without an active scroll bar the whole item rectangle is usable. Otherwise the
                // strip from the scroll bar's near edge onward is cut off, plus one pixel.
                if (!scrollBar.IsActive)
                {
                    return this.PaintState.ItemRect;
                }
                Rectangle bounds = this.PaintState.ItemRect;
                if (scrollBar.Horizontal)
                {
                    Rectangle box = scrollBar.Box;
                    bounds.Height -= bounds.Bottom - box.Top + 1;
                }
                else
                {
                    Rectangle box2 = scrollBar.Box;
                    // Example: Left 0, Width 200 (Right 200) and a scroll box at Left 192 give
                    // Width = 200 - (200 - 192 + 1) = 191.
                    bounds.Width -= bounds.Right - box2.Left + 1;
                }
                return bounds;
            }
        }


        Size ICategory.CalcMinSize(IGraphicsEx gr)
        {
            // Only the width is computed, as the widest item's minimum width. The height stays 0,
            // and an empty list yields 0 by 0.
            Size result = new Size(0, 0);
            Font itemFont = Font;
            foreach (ICategoryObject categoryObject in items)
            {
                int width = result.Width;
                Size size = categoryObject.CalcMinSize(gr, itemFont, categoryObject.Text);
                result.Width = Math.Max(width, size.Width);
            }
            return result;
        }


        ICategoryBarPainter ICategory.Painter
        {
            get
            {
                return PaintState.CategoryPainter;
            }
            set
            {
                PaintState.CategoryPainter = value;
            }
        }


        CategoryFlags ICategory.Flags
        {
            get
            {
                // Reports PaintIcon regardless of state.
                return CategoryFlags.PaintIcon;
            }
        }


        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable)items).GetEnumerator();
        }


        Category ICategory.Category
        {
            get
            {
                // The Category the bar associates with this list, used when capturing the mouse
                // and creating graphics.
                return ownerCategory;
            }
            set
            {
                ownerCategory = value;
            }
        }

        void IAmbientNotification.UpdateColors(IAmbientDisplay ambientColors)
        {
            if (ambientColors != null)
            {
                // The check mark color follows the ambient FillDarkShadow color. A null ambient
                // leaves the current color unchanged.
                PaintState.ColorCheck = ambientColors.GetElementColor(ElementColor.FillDarkShadow);
            }
        }


        bool IDockableBarMouse.OnMouseMove(MouseEventArgs e)
        {
            // The scroll bar gets the first chance at the move. When it consumes the move, the
            // hover state of the items is not touched.
            if (scrollBar.OnMouseMove(e.X, e.Y))
            {
                return true;
            }
            int yPosition;
            CategoryItem.Click click;
            int index = HitTestDetailed(e.X, e.Y, items, scrollPosition, PaintState, out yPosition, out click);
            // Only the text, icon and check areas make a row hot. The plus and children areas do
            // not.
            if (click != CategoryItem.Click.Text && click != CategoryItem.Click.Icon && click != CategoryItem.Click.Check)
            {
                index = -1;
            }
            // The cursor is changed only with the MouseCursor flag. During a press it shows Hand
            // over the pressed row and No elsewhere. Otherwise it shows Hand over a hot row and
            // Arrow elsewhere.
            if ((PaintState.StateBits & CategoryPaint.Flags.MouseCursor) != 0)
            {
                if (pressedIndex != -1)
                {
                    if (index == pressedIndex)
                    {
                        categoryBar.Cursor = Cursors.Hand;
                    }
                    else
                    {
                        categoryBar.Cursor = Cursors.No;
                    }
                }
                else
                {
                    if (index != -1)
                    {
                        categoryBar.Cursor = Cursors.Hand;
                    }
                    else
                    {
                        categoryBar.Cursor = Cursors.Arrow;
                    }
                }
            }
            // This runs even when index is -1 so that the previous hot item is repainted without its
            // highlight.
            SetHotItem(index, yPosition);
            return false;
        }


        bool IDockableBarMouse.OnMouseDown(MouseEventArgs e)
        {
            // A press on the scroll bar captures the mouse so dragging keeps working outside the
            // list.
            if (scrollBar.OnMouseDown(e.X, e.Y))
            {
                categoryBar.CaptureChild(true, ownerCategory);
                return true;
            }
            int x = e.X;
            int y = e.Y;
            int yPosition;
            CategoryItem.Click click;
            int index = HitTestDetailed(x, y, items, scrollPosition, PaintState, out yPosition, out click);
            if (index == -1)
            {
                return false;
            }
            // For the left button, the part hit decides whether release toggles the check. The
            // check box always toggles it. The icon toggles it when the item has the CheckBox
            // flag. The text toggles it only with CheckBox set and ShowSelected off.
            if (e.Button == MouseButtons.Left)
            {
                CategoryItem categoryItem = items[index];
                checkPressed = false;
                switch (click)
                {
                    case CategoryItem.Click.Check:
                        checkPressed = true;
                        break;
                    case CategoryItem.Click.Icon:
                        if ((categoryItem.flagBits & CategoryItem.Flags.CheckBox) != 0)
                        {
                            checkPressed = true;
                        }
                        break;
                    case CategoryItem.Click.Text:
                        if ((PaintState.StateBits & CategoryPaint.Flags.ShowSelected) == 0)
                        {
                            if ((categoryItem.flagBits & CategoryItem.Flags.CheckBox) != 0)
                            {
                                checkPressed = true;
                            }
                        }
                        break;
                    case CategoryItem.Click.Plus:
                    case CategoryItem.Click.Children:
                        // Plus and children clicks act at once and return without recording a
                        // press or capturing the mouse.
                        categoryItem.HandleClick(new Point(x, y), yPosition, click, PaintState);
                        return false;
                }
                // The press is recorded and the mouse captured, so the release is delivered even
                // if it happens outside the list.
                pressedIndex = index;
                categoryBar.CaptureChild(true, ownerCategory);
                return false;
            }
            // Buttons other than left and right are ignored. A right press is recorded so its
            // release can raise a context menu event.
            if (e.Button != MouseButtons.Right)
            {
                return false;
            }
            pressedIndex = index;
            categoryBar.CaptureChild(true, ownerCategory);
            return false;
        }


        bool IDockableBarMouse.OnMouseUp(MouseEventArgs e)
        {
            CategoryEvent clickEvent;
            bool invalidate;
            bool notify;
            // Ending a scroll bar drag releases capture and repaints the whole item area. No item
            // event is raised.
            if (scrollBar.OnMouseUp())
            {
                categoryBar.CaptureChild(false, ownerCategory);
                categoryBar.InvalidateRect(PaintState.ItemRect);
                return false;
            }
            if (pressedIndex != -1)
            {
                categoryBar.CaptureChild(false, ownerCategory);
            }
            int i = HitTest(e.X, e.Y);
            // An event is raised only when the release hits the same item that was pressed, so
            // dragging off an item before releasing cancels the click.
            if (i != -1 && i == pressedIndex)
            {
                CategoryItem categoryItem = items[i];
                notify = true;
                if (e.Button != MouseButtons.Left)
                {
                    // Only left and right presses set pressedIndex, so this branch handles the
                    // right button. It sends ContextMenu and does not repaint.
                    clickEvent = CategoryEvent.ContextMenu;
                    invalidate = false;
                }
                else
                {
                    if (checkPressed)
                    {
                        // The check toggle sends a Check event and suppresses the SelectionChanged
                        // notification. The selection below is still updated.
                        categoryItem.Checked = !categoryItem.Checked;
                        categoryBar.SendClick(categoryBar.SelectedCategory, categoryItem, CategoryEvent.Check, e.X, e.Y);
                        notify = false;
                    }
                    clickEvent = CategoryEvent.SelectionChanged;
                    // Selection is applied only with ShowSelected on. Otherwise SelectionChanged
                    // is still sent but no item is marked.
                    if ((PaintState.StateBits & CategoryPaint.Flags.ShowSelected) != 0)
                    {
                        SetSelection(i);
                    }
                    invalidate = true;
                }
                if (notify)
                {
                    categoryBar.SendClick(categoryBar.SelectedCategory, categoryItem, clickEvent, e.X, e.Y);
                }
                if (invalidate)
                {
                    // Repaints just the clicked row and forces an immediate update, which also
                    // shows the newly selected item.
                    InvalidateItem(categoryItem, false, true, i);
                }
            }
            pressedIndex = -1;
            // Hover tracking is reset along with the press.
            hotIndex = -1;
            return false;
        }

        void IDockableBarMouse.OnMouseEnter()
        {
        }


        void IDockableBarMouse.OnMouseLeave()
        {
            // Passing -1 repaints the last hot row without its highlight and leaves no hot row.
            SetHotItem(-1, -1);
        }


        void IDockableBarMouse.OnCancel()
        {
            // Only a scroll bar drag is cancelled here. Capture is released and the area repainted
            // when CancelTrack reports success.
            if (scrollBar.IsTracking())
            {
                if (scrollBar.CancelTrack())
                {
                    categoryBar.CaptureChild(false, ownerCategory);
                    categoryBar.InvalidateRect(PaintState.ItemRect);
                }
            }
        }


        void IDockableBarMouse.OnMouseHover()
        {
        }


        void IScrollBarContainer.UpdateScrollPosition(EmbeddedScrollBar scrollBar)
        {
            // Called by the embedded scroll bar when it moves. It copies the new first visible
            // index and repaints the item area.
            scrollPosition = scrollBar.Position;
            categoryBar.InvalidateRect(PaintState.ItemRect);
        }

        private void InvalidateItem(CategoryItem item, bool toBottom, bool update, int index)
        {
            // With no item, the whole item rectangle is invalidated. With toBottom, the area runs
            // from the item's top to the list's bottom. Otherwise it covers one row height plus
            // one pixel.
            Rectangle bounds = PaintState.ItemRect;
            if (item != null)
            {
                bounds.Y = item.yPosition;
                if (toBottom)
                {
                    // Example: ItemRect top 10, height 200, item at y 70 gives height 200 - 60 =
                    // 140, ending at 210 like the list.
                    bounds.Height -= bounds.Y - PaintState.ItemRect.Top;
                }
                else
                {
                    bounds.Height = item.GetHeight(PaintState, index, true) + 1;
                }
            }
            categoryBar.InvalidateRect(bounds);
            if (update)
            {
                categoryBar.Update();
            }
        }

        private bool SetSelection(int index)
        {
            // Reselecting the current index returns true without repainting.
            if (selectedIndex == index)
            {
                return true;
            }
            if (index != -1)
            {
                CategoryItem newItem = items[index];
                // Items without the Selectable flag are refused, and the current selection stays
                // as it was.
                if ((newItem.flagBits & CategoryItem.Flags.Selectable) == 0)
                {
                    return false;
                }
                newItem.flagBits |= CategoryItem.Flags.Selected;
            }
            if (selectedIndex != -1)
            {
                CategoryItem oldItem = items[selectedIndex];
                oldItem.flagBits &= ~CategoryItem.Flags.Selected;
                // The old row is repainted only when attached to a bar. The new row is not
                // invalidated here, so callers repaint it themselves, as OnMouseUp does.
                if (categoryBar != null)
                {
                    InvalidateItem(oldItem, false, true, selectedIndex);
                }
            }
            selectedIndex = index;
            return true;
        }

        private void SetHotItem(int index, int yPosition)
        {
            // Hover changes are drawn straight onto a graphics object from the bar rather than by
            // invalidating, so only the two affected rows are redrawn.
            if (index == hotIndex)
            {
                return;
            }
            IGraphicsEx gr = categoryBar.CreateGraphicsExt(ownerCategory);
            // Text is redrawn on hover only with the MouseText flag, for example when text
            // switches to link style. Otherwise only the highlight changes.
            CategoryPaint.PaintFlags flags = PaintState.CurrentPaintFlags & ~(CategoryPaint.PaintFlags.Text | CategoryPaint.PaintFlags.EraseText);
            if ((PaintState.StateBits & CategoryPaint.Flags.MouseText) != 0)
            {
                flags |= CategoryPaint.PaintFlags.Text | CategoryPaint.PaintFlags.EraseText;
            }
            PaintState.BeginPaint(gr, this, ClipBounds);
            // The previous hot row is drawn with HiliteOff at its stored position before the new
            // row is drawn with HiliteOn.
            if (hotIndex != -1)
            {
                flags |= CategoryPaint.PaintFlags.HiliteOff;
                PaintItem(gr, hotIndex, hotPosition, false, flags);
                flags &= ~CategoryPaint.PaintFlags.HiliteOff;
            }
            if (index != -1)
            {
                flags |= CategoryPaint.PaintFlags.HiliteOn;
                PaintItem(gr, index, yPosition, true, flags);
            }
            PaintState.EndPaint(gr);
            // The graphics object was created for this call and is released after EndPaint.
            gr.Dispose();
            hotIndex = index;
            hotPosition = yPosition;
        }

        private int HitTest(int x, int y)
        {
            int yPosition;
            CategoryItem.Click click;
            return HitTestDetailed(x, y, items, scrollPosition, PaintState, out yPosition, out click);
        }

        
        /// <summary>
        /// Returns the item index under the point, or -1, and reports the row's top in yPosition
        /// and the part hit in click. An empty list or a zero row height returns -1 early, which
        /// also avoids dividing by zero below.
        /// </summary>
        internal int HitTestDetailed(int x, int y, CategoryItems items, int scrollPosition, CategoryPaint paint, out int yPosition, out CategoryItem.Click click)
        {
            int count = items.Count;
            yPosition = -1;
            click = CategoryItem.Click.None;
            if (count == 0)
            {
                return -1;
            }
            if (paint.RowHeight == 0)
            {
                return -1;
            }
            Rectangle rect = paint.ItemRect;
            int firstRowTop = rect.Top + paint.ItemGap;
            int left = rect.Left;
            Point location = new Point(x, y);
            if ((paint.StateBits & CategoryPaint.Flags.MultiHeight) == 0)
            {
                // Uniform rows are found by arithmetic. Example: top 10, gap 2, row height 20, y
                // 55, scroll 3 give (55 - 12) / 20 = 2, so index 5 with row top 12 + 2 * 20 = 52.
                yPosition = (y - firstRowTop) / paint.RowHeight;
                int index = scrollPosition + yPosition;
                if (index >= count || index < 0)
                {
                    return -1;
                }
                yPosition = firstRowTop + (index - scrollPosition) * paint.RowHeight;
                click = items[index].DetectMouse(location, new Point(left, yPosition), paint);
                // A point inside a row but on none of its active parts counts as a miss.
                if (click == CategoryItem.Click.None)
                {
                    return -1;
                }
                return index;
            }
            else
            {
                int rowTop = firstRowTop;
                int bottom = firstRowTop;
                CategoryItem categoryItem = null;
                int index;
                // With variable row heights, rows are walked from the first visible item, adding
                // each item's height until the row containing y is found.
                for (index = scrollPosition; index < count; index++)
                {
                    categoryItem = items[index];
                    bottom = rowTop + categoryItem.GetHeight(paint, index, false);
                    if (y > rowTop && y < bottom)
                    {
                        break;
                    }
                    rowTop = bottom;
                }
                // Running past the last item means the point is below all rows.
                if (index == count)
                {
                    return -1;
                }
                yPosition = rowTop;
                click = categoryItem.DetectMouse(location, new Point(left, rowTop), paint);
                if (click == CategoryItem.Click.None)
                {
                    return -1;
                }
                return index;
            }
        }

        /// <summary>
        /// The list's own icon painter wins. Otherwise the bar's painter of the requested size is
        /// used, and the result is null when neither exists.
        /// </summary>
        internal IUIPaint GetIconPaint(bool small)
        {
            IUIPaint paint;
            if (small)
            {
                paint = smallPaint;
            }
            else
            {
                paint = bigPaint;
            }
            if (null != paint)
            {
                return paint;
            }
            if (categoryBar != null)
            {
                if (small)
                {
                    paint = categoryBar.UIPaintSmall;
                }
                else
                {
                    paint = categoryBar.UIPaintBig;
                }
            }
            return paint;
        }

        internal void UpdateScrollBar()
        {
            Rectangle box;
            if ((PaintState.StateBits & CategoryPaint.Flags.MultiHeight) != 0)
            {
                // With variable-height rows, the scroll bar is hidden and no scroll limits are
                // computed.
                scrollBar.Visible = false;
                return;
            }
            scrollBar.Visible = true;
            box = PaintState.ItemRect;
            if (PaintState.CategoryPainter != null)
            {
                // An attached painter may adjust the area the scroll bar is sized against.
                box = PaintState.CategoryPainter.AdjustRect(PainterRect.Scroll, box);
            }
            CalcScrollBar(ref box);
        }

        internal void Recalculate(bool recalcMetrics, bool invalidate, bool resetLayout)
        {
            if (recalcMetrics)
            {
                // Metrics come first because item layout depends on the row height. Multi-height
                // data and the scroll bar are then refreshed from the result.
                RecalculateMetrics(resetLayout);
                RecalculateItems(resetLayout);
            }
            PaintState.RecalcMultiHeight(items);
            UpdateScrollBar();
            if (invalidate)
            {
                // A null item invalidates the whole item rectangle, followed by an immediate
                // update.
                InvalidateItem(null, true, true, 0);
            }
        }

        internal void RecalculateMetrics(bool resetLayout)
        {
            // The small or large icon painter is chosen by the ImgSmall flag, and it feeds the row
            // height calculation.
            IUIPaint paint = GetIconPaint((PaintState.StateBits & CategoryPaint.Flags.ImgSmall) != 0);
            PaintState.Recalculate(paint, Font, resetLayout);
            ItemHeight = PaintState.RowHeight;
        }

        private void RecalculateItems(bool resetLayout)
        {
            foreach (CategoryItem categoryItem in items)
            {
                categoryItem.Recalculate(PaintState, resetLayout);
            }
        }

        private void PaintItem(IGraphicsEx gr, int index, int yPos, bool fHighlight, CategoryPaint.PaintFlags flags)
        {
            // Uses the bar's current colors rather than the ones stored during the last Paint.
            ColorButton colors = categoryBar.Colors;
            items[index].Paint(gr, new Point(PaintState.ItemRect.Left, yPos), index, fHighlight, PaintState, colors, flags);
        }

        private int CalcScrollBar(ref Rectangle rect)
        {
            // Scrolling is computed in whole rows. Example: 10 rows of 20 in a height of 130 give
            // a maximum of ceil(70 / 20) = 4 and a ratio of 130 / 200 = 0.65.
            int totalHeight = items.Count * PaintState.RowHeight;
            if (totalHeight > rect.Height)
            {
                maxScrollPosition = (int)Math.Ceiling((double)(totalHeight - rect.Height) / PaintState.RowHeight);
                // The first visible index is clamped so shrinking content or a taller area never
                // leaves blank rows scrolled past the end.
                scrollPosition = Math.Min(scrollPosition, maxScrollPosition);
                scrollRatio = (double)rect.Height / totalHeight;
                scrollBar.Initialize(rect.Height, scrollRatio, maxScrollPosition, EmbeddedScrollBar.Flags.Active | EmbeddedScrollBar.Flags.Closable);
                // Returns the 8 pixel strip width that PaintScrollBar also uses.
                return 8;
            }
            // When every row fits, the list snaps back to the top and reports no strip.
            scrollPosition = (maxScrollPosition = 0);
            return 0;
        }

        private void PaintScrollBar(IGraphicsEx gr, ref Rectangle rect)
        {
            // An 8 pixel strip on the right edge of rect. It is drawn only when there is something
            // to scroll.
            Rectangle box = new Rectangle(rect.Right - 8 + 1, rect.Top, 8, rect.Height + 1);
            if (maxScrollPosition > 0)
            {
                scrollBar.Paint(gr, insideColor, darkColor, ref box);
            }
        }
    }
}
