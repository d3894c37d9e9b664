/*
 * Implements a WinForms dockable bar that stacks categories vertically. Each category has a
 * caption strip and, while active, a client area drawn by its own client object. The Style setter
 * picks a painter object that decides how captions look and how rectangles are adjusted.
 * RecalculateMetrics derives ItemHeight and extraHeight from the item font and that painter.
 * LayoutCategories then uses those values to give every visible category a vertical position
 * (order) and client bounds, and PaintClient redoes the layout whenever LayoutPending is set
 * before drawing. Mouse events go first to an optional MouseHandler; FindCategory then sends them
 * to caption hot tracking and press-to-activate, or to the mouse handler of the category under the
 * pointer. Categories in the same group act as a radio choice, with one active at a time, while
 * ungrouped categories toggle on their own.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

using DravoTec.WinForms.CategBar.Internal;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.CategBar {
    public class CategoryBar : DockableBar, ICategoryBar, IPersistable, IDisposable, IDockableBarMouse {
        private const CategoryBarStyle DefaultStyle = CategoryBarStyle.WinXP;
        private const StringAlignment DefaultTextAlignment = StringAlignment.Near;
        private const int DefaultSelectedIndex = -1;
        private const string DefaultFontName = "Arial";
        private const int DefaultFontSize = 8;

        /// <summary>
        /// Gives the look of a caption while the mouse is held down on it, chosen by the low four
        /// bits of ActiveFrameStyle in PaintCaption. The table has sixteen entries, one for each
        /// possible value of those bits, so that index is always in range.
        /// </summary>
        private static CategoryOptions[] pressedStyles = new CategoryOptions[] {
            CategoryOptions.None,
            CategoryOptions.Expandable,
            CategoryOptions.Selectable,
            CategoryOptions.Expandable,
            CategoryOptions.Hidden,
            CategoryOptions.ExpandableHidden,
            CategoryOptions.Selectable | CategoryOptions.Hidden,
            CategoryOptions.ExpandableHidden,
            CategoryOptions.Bordered,
            CategoryOptions.Expandable | CategoryOptions.Bordered,
            CategoryOptions.SelectableBordered,
            CategoryOptions.Expandable | CategoryOptions.Bordered,
            CategoryOptions.Hidden,
            CategoryOptions.ExpandableHidden,
            CategoryOptions.Selectable | CategoryOptions.Hidden,
            CategoryOptions.ExpandableHidden,
        };

        private Categories categories;
        /// <summary>
        /// Height of one caption strip, taken from the painter in RecalculateMetrics and used by
        /// layout, hit testing and CaptionRect.
        /// </summary>
        internal int ItemHeight;
        /// <summary>
        /// Vertical step that each visible category uses apart from its client height: ItemHeight
        /// plus the painter's ExtraSpace plus ButtonSpacing.Height. For example, 20 + 4 + 2 gives
        /// 26.
        /// </summary>
        private int extraHeight;

        /// <summary>
        /// Insets read by ClientToCaption and CaptionRect. Left and Top are offsets, while Width
        /// and Height are used as the right and bottom insets, not as a size.
        /// </summary>
        private Rectangle borderGaps;
        /// <summary>
        /// PlaceCategory shrinks every client rectangle by this amount on each side. The
        /// constructor sets it to 0.
        /// </summary>
        private int borderGap;
        internal Size ButtonSpacing;

        /// <summary>
        /// Index of the selected category, or -1 for none. PaintClient marks that caption Current,
        /// and PaintCategoryState never hot-tracks it.
        /// </summary>
        internal int selectedIndex = -1;
        private ColorButton colors;
        /// <summary>
        /// Face options used when PaintClient fills the whole caption area background.
        /// </summary>
        private CategoryOptions colorHilite;
        /// <summary>
        /// Frame options for a released caption in PaintCaption. Its low four bits select the
        /// pressed variant from pressedStyles.
        /// </summary>
        internal CategoryOptions ActiveFrameStyle;
        /// <summary>
        /// LayoutPending makes the next PaintClient lay out again. ChildCaptured is set by
        /// CaptureChild, and HotTracking enables caption highlighting and the hand cursor.
        /// Selectable makes captions repaint as pressed or released, and the two Owns bits decide
        /// whether Dispose releases the images.
        /// </summary>
        [Flags]
        internal enum BarFlags {
            Enabled = 0x1,
            ChildCaptured = 0x2,
            MouseCaptured = 0x4,
            Scroll = 0x8,
            HotTracking = 0x10,
            OwnsBigImage = 0x40,
            OwnsSmallImage = 0x80,
            Selectable = 0x100,
            LayoutPending = 0x200,
        }
        internal BarFlags Flags;
        internal int Spacing;
        internal Font ItemFont, CaptionFont;
        private StringFormat format;
        private System.Drawing.Image imageBig, imageSmall;
        private ICategoryBarPainter painter;

        private CategoryBarStyle style;
        private IExtensionX ownerExt;
        internal IUIPaint BigUIPaint;
        internal IUIPaint SmallUIPaint;
        /// <summary>
        /// Caption currently drawn in the hot-track state. ClearHotTrack repaints it as normal and
        /// resets this field to null.
        /// </summary>
        private Category lastHT;
        /// <summary>
        /// Top-left of the client rectangle during PaintClient, reset to 0,0 once painting ends.
        /// </summary>
        private Point paintOrigin;
        /// <summary>
        /// Gets the first chance at each mouse event. When its move, down or up method returns
        /// true, the bar does none of its own handling.
        /// </summary>
        internal IDockableBarMouse MouseHandler;
        /// <summary>
        /// Last category hit by FindCategory, which tests it before scanning; activeHTi holds its
        /// index.
        /// </summary>
        private Category activeHT;
        private int activeHTi;
        /// <summary>
        /// Category whose client handler received OnMouseEnter. LeaveHoverCategory sends the
        /// matching leave and clears it.
        /// </summary>
        private Category hoverCategory;
        /// <summary>
        /// While this is non-null, FindCategory returns this category for every mouse position.
        /// </summary>
        private Category captureChild;
        /// <summary>
        /// Index of the caption on which the mouse went down, or -1 when no press is pending.
        /// OnMouseUp activates a category only if the release is over this same index.
        /// </summary>
        private int downIndex = -1;

        /// <summary>
        /// The fonts, format and flags are set before Style. The Style setter creates the painter
        /// and, through ICategoryBar.Painter, pushes colors and, when visible, recalculates metrics
        /// and lays out, and those steps read these fields.
        /// </summary>
        public CategoryBar()
            : base(SysaVo.WinForms.Internal.ElementColor.HotTrack) {
            categories = new Categories(this);

            selectedIndex = DefaultSelectedIndex;
            borderGap = 0;
            Spacing = 1;

            ActiveFrameStyle = CategoryOptions.Bordered;
            colorHilite = CategoryOptions.None;

            ItemFont = new Font(DefaultFontName, DefaultFontSize);
            // Both fields refer to the same Font object. Dispose compares the references so the
            // font is not disposed twice.
            CaptionFont = ItemFont;
            colors = new ColorButton();

            format = new StringFormat();
            format.Alignment = StringAlignment.Near;
            format.LineAlignment = StringAlignment.Center;
            format.FormatFlags |= StringFormatFlags.NoWrap;

            // LayoutPending makes the first paint lay out the categories.
            Flags = BarFlags.Enabled | BarFlags.LayoutPending;

            Style = DefaultStyle;
            Dock = DockArea.None;
            AutoSize = true;
            Border = DockBorder.None;
            ZOrder = 8;
        }

        void IPersistable.Serialize(bool saving, IPersistBase pers) {
            this.Serialize(saving, pers);
        }

        /// <summary>
        /// The base state is handled first, then the build number, style and colors. The style is
        /// read into newStyle and applied only when loading, after the colors are read, because the
        /// Style setter rebuilds the painter.
        /// </summary>
        protected void Serialize(bool saving, IPersistBase pers) {
            base.Serialize(saving, pers);
            int version = 0;
            pers.Serialize("Build", ref version, 0);

            CategoryBarStyle newStyle = (CategoryBarStyle)pers.Serialize("Style", (Enum)style, (Enum)CategoryBarStyle.WinXP);
            pers.Serialize("Colors", colors, null, ObjFlags.InfiniteDepth | ObjFlags.LimitedPoly);
            if(!saving)
                Style = newStyle;
        }

        /// <summary>
        /// Releases the fonts, the string format and the painter. Each image is disposed only when
        /// its Owns flag is set, but both image fields are cleared in any case.
        /// </summary>
        void IDisposable.Dispose() {
            ItemFont.Dispose();
            if(CaptionFont != ItemFont) CaptionFont.Dispose();
            format.Dispose();
            if(imageBig != null) {
                if((Flags & BarFlags.OwnsBigImage) != 0)
                    imageBig.Dispose();
                imageBig = null;
            }
            if(imageSmall != null) {
                if((Flags & BarFlags.OwnsSmallImage) != 0)
                    imageSmall.Dispose();
                imageSmall = null;
            }
            painter.Dispose();
        }

        /// <summary>
        /// Metrics are recalculated first, then colors are pushed to the painter and active
        /// clients, and finally active clients are activated again with the current painter.
        /// </summary>
        private void UpdateAppearance() {
            RecalculateMetrics();
            CheckAmbience();
            ReactivateCategories();
        }

        internal void RedrawBar() {
            Repaint();
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Categories Categories {
            get {
                return categories;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ColorButton Colors {
            get {
                return colors;
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public StringAlignment TextAlignment {
            // Reads and writes the StringFormat shared by every DrawCaption call. A change shows
            // at the next paint, since nothing is redrawn here.
            get {
                return format.Alignment;
            }

            set {
                format.Alignment = value;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Font Font {
            get {
                return ItemFont;
            }

            // Recalculating metrics makes ItemHeight follow the new font height. The layout is not
            // redone here.
            set {
                ItemFont = value;
                RecalculateMetrics();
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Font TitleFont {
            get {
                return CaptionFont;
            }

            set {
                // Metrics are recalculated, but RecalculateMetrics measures ItemFont, so the
                // height of this font does not change ItemHeight.
                CaptionFont = value;
                RecalculateMetrics();
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Size ButtonGap {
            get {
                return ButtonSpacing;
            }

            set {
                ButtonSpacing = value;
                RecalculateMetrics();
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public int BorderGap {
            // The getter returns only the left inset, while the setter makes all four insets
            // equal. ClientToCaption treats Width and Height as right and bottom insets, so a
            // value of 3 shrinks the caption area by 3 on every side.
            get {
                return borderGaps.Left;
            }

            set {
                borderGaps = new Rectangle(value, value, value, value);
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        internal Rectangle BorderGaps {
            get {
                return borderGaps;
            }

            set {
                borderGaps = value;
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int SelectedIndex {
            // The setter goes through ActivateCategory without raising events. A negative value
            // clears the selection, and an index past the end is ignored. Giving the index of an
            // active ungrouped category collapses it.
            get {
                return selectedIndex;
            }
            set {
                ActivateCategory(value, false, false);
            }
        }

        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public System.Drawing.Image ImageBig {
            get {
                return imageBig;
            }
            set {
                imageBig = value;
                // An existing big painter gets the image at 32 by 32 cells. When there is none
                // yet, UIPaintBig picks the image up when it first creates one.
                if(BigUIPaint != null) BigUIPaint.SetImage(imageBig, 32, 32);
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public System.Drawing.Image ImageSmall {
            get {
                return imageSmall;
            }
            set {
                imageSmall = value;
                // An existing small painter gets the image at 16 by 16 cells. When there is none
                // yet, UIPaintSmall picks it up later.
                if(SmallUIPaint != null) SmallUIPaint.SetImage(imageSmall, 16, 16);
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Category SelectedCategory {
            get {
                // With no selection the getter returns null; otherwise it indexes the collection
                // directly.
                if(selectedIndex == -1) return null;
                return categories[selectedIndex];
            }
            set {
                // Categories are matched by reference. A value that is not in the collection
                // leaves the selection unchanged.
                int i = 0;
                foreach(Category v in categories) {
                    if(v == value) {
                        SelectedIndex = i;
                        break;
                    }
                    i++;
                }
            }
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public CategoryBarStyle Style {
            get {
                return style;
            }

            // The old painter restores the bar and is disposed before the new one is built.
            // Standard maps to CategoryBarPainter2, WinXP to CategoryBarPainter, and every other
            // style to DefaultCategoryBarPainter with the style passed in. The assignment through
            // ICategoryBar.Painter hands the new painter to active clients and relays out the bar.
            set {
                ICategoryBarPainter painter = null;
                if(this.painter != null) {
                    this.painter.RestoreCategoryBar();
                    this.painter.Dispose();
                    this.painter = null;
                }
                style = value;
                switch(style) {
                    case CategoryBarStyle.Standard:
                        painter = new CategoryBarPainter2(this);
                        break;
                    case CategoryBarStyle.WinXP:
                        painter = new CategoryBarPainter(this);
                        break;
                    default:
                        painter = new DefaultCategoryBarPainter(this, style);
                        break;
                }
                ((ICategoryBar)this).Painter = painter;
            }
        }

        public void Refresh() {
            RedrawBar();
        }

        protected override DockBorder DefaultDockBorder {
            get {
                return DockBorder.None;
            }
        }

        protected override DockArea DefaultDock {
            get {
                return DockArea.None;
            }
        }

        /// <summary>
        /// The width is the largest of 40, each caption's minimum width from the painter, the width
        /// returned by CalcMinSize handlers, and each client's minimum width. The left and right
        /// gaps plus 8 are then added; for example, with gaps 2 and 2 and a widest item of 120, the
        /// result is 132. The height is simply the available height.
        /// </summary>
        private Size CalcSize(ref Size sizeAvail) {
            Size size = new Size(40, 40);
            // One graphics context serves every measurement and is disposed after the loop.
            IGraphicsEx gx = PreparePaint(null, false);
            foreach(Category cat in categories) {
                int w = size.Width;
                int w2 = painter.CalcMinSize(gx, cat.Text, CaptionFont).Width;
                size.Width = Math.Max(w, w2);

                int w1 = size.Width;
                w2 = RaiseCalcMinSize(cat, size).Width;
                size.Width = Math.Max(w1, w2);

                ICategory client = cat.Client;
                if(client != null) {
                    // Each client's minimum size is stored on its category. LayoutCategories later
                    // uses its height as the client height of an active ungrouped category.
                    cat.size = client.CalcMinSize(gx);
                    size.Width = Math.Max(size.Width, cat.size.Width);
                }
            }
            ((IDisposable)gx).Dispose();
            size.Width +=
                borderGaps.Left + borderGaps.Width + 8;
            size.Height = sizeAvail.Height;
            return size;
        }

        public event CategoryEventHandler Click;
        internal void RaiseClick(Category cat, ICategoryObject obj, CategoryEvent e, int x, int y) {
            if(Click != null)
                Click(this, new CategoryEventArgs(cat, obj, e, x, y));
        }

        public event CategoryPaintEventHandler Paint;
        internal void RaisePaint(IGraphicsEx gx, ref Rectangle r, ICategoryObject obj, CategoryPaint paint) {
            if(Paint != null)
                Paint(this, new CategoryPaintEventArgs(gx, ref r, obj, paint));
        }

        public event CategoryEventHandler Resize;
        internal void RaiseResize(Category activeCat) {
            if(Resize != null)
                Resize(this, new CategoryEventArgs(activeCat, null, CategoryEvent.CategoryResized, 0, 0));
        }

        public event CategoryEventHandler Scroll;
        internal void RaiseScroll(Category activeCat, int pos) {
            if(Scroll != null)
                Scroll(this, new CategoryEventArgs(activeCat, null, CategoryEvent.CategoryScrolled, pos, pos));
        }

        public event CategoryEventHandler CalcMinSize;
        /// <summary>
        /// Handlers read the proposed size from X and Y and may overwrite them, and the new X and Y
        /// are returned. With no subscribers the size comes back unchanged.
        /// </summary>
        internal Size RaiseCalcMinSize(Category c, Size size) {
            if(CalcMinSize != null) {
                CategoryEventArgs tmp = new CategoryEventArgs(c, null, CategoryEvent.CalcMinSize, size.Width, size.Height);
                CalcMinSize(this, tmp);
                return new Size(tmp.X, tmp.Y);
            }
            return size;
        }

        /// <summary>
        /// Example: r = (0,0,200,300) with all gaps 4 becomes (4,4,192,292), since each side is
        /// removed once.
        /// </summary>
        private Rectangle ClientToCaption(Rectangle r) {
            r.X += borderGaps.Left;
            r.Width -= borderGaps.Left;
            r.Y += borderGaps.Top;
            r.Height -= borderGaps.Top;
            r.Width -= borderGaps.Width;
            r.Height -= borderGaps.Height;
            return r;
        }

        /// <summary>
        /// Nothing is drawn when there are no categories. A print pass always lays out and then
        /// leaves LayoutPending set, so the next screen paint lays out again against the screen
        /// rectangle.
        /// </summary>
        protected override bool PaintClient(PaintBar paint, ref PaintInfo paintInfo) {
            if(categories.Count == 0)
                return true;

            Rectangle r = paintInfo.rClient;
            if((Flags & BarFlags.LayoutPending) != 0 || (paint & PaintBar.Printing) != 0) {
                CheckSelection();
                LayoutCategories(r);
                if((paint & PaintBar.Printing) != 0)
                    Flags |= BarFlags.LayoutPending;
                else Flags &= ~BarFlags.LayoutPending;
            }

            paintOrigin = r.Location;
            r = ClientToCaption(r);
            IGraphicsEx gx = paintInfo.gx;
            // The whole caption area background is drawn first. The painter's outer frame then
            // returns the smaller rectangle used for the captions.
            colors.PaintFace(gx, ref r, colorHilite, ItemStates.StateMask);
            Size captionSize = new Size(r.Width, ItemHeight);
            r = painter.PaintExternal(gx, r, captionSize, colors);
            Rectangle capPaint = r;
            capPaint.Height = ItemHeight;

            int count = categories.Count;
            ColorButton clientColors = colors;
            bool prevActive = false, current = false;
            // PrevActive tells the painter that the previous visible category is open.
            // clientColors keeps the colors of the last selected category painted so far, or the
            // bar colors before that one, and active clients are drawn with it.
            for(int no = 0; no < count; no++) {
                Category c = categories[no];
                if(!c.Visible)
                    continue;

                PainterItemStates state = PainterItemStates.Normal;
                if(prevActive) state |= PainterItemStates.PrevActive;
                if(no == selectedIndex) {
                    current = true;
                    state |= PainterItemStates.Current;
                }
                else current = false;
                prevActive = c.Active;
                if(prevActive) state |= PainterItemStates.Active;

                ColorButton cc = c.colorButton;
                if(cc == null) cc = colors;
                // The caption's Y position comes from the order value that LayoutCategories
                // stored.
                capPaint.Y = c.order;
                painter.PaintItem(gx, capPaint, c.bounds, c, cc, state, captionSize);
                if(current) clientColors = cc;

                // The clip is widened by one pixel to the right and bottom so the client can draw
                // on its Right and Bottom edges. The previous clip is restored afterwards.
                if(c.Active) {
                    Rectangle clientRect = c.bounds;
                    Rectangle clipRect = clientRect;
                    clipRect.Width += 1;
                    clipRect.Height += 1;
                    Region region = new Region(clipRect);
                    Region oldclip = gx.Clip;
                    gx.Clip = region;
                    // The background is filled only when an inside color is set and the painter
                    // does not declare NoBackground.
                    if(!clientColors.InsideColor.IsEmpty && (painter.Flags & PainterFlags.NoBackground) == 0) {
                        Brush br = new SolidBrush(clientColors.InsideColor);
                        gx.FillRectangle(br, clientRect);
                        br.Dispose();
                    }
                    c.Client.Paint(gx, clientRect, clientColors);
                    gx.Clip = oldclip;
                    region.Dispose();
                }
            }
            paintOrigin = new Point(0, 0);
            return true;
        }

        /// <summary>
        /// ColorChanged refreshes metrics, colors and clients, while Invalidate only marks the
        /// layout as pending. BestSize writes CalcSize into the BarBestSize argument, and
        /// PropertiesUpdated refreshes colors only. The method always returns 0.
        /// </summary>
        protected override int OnBarEvent(BarEvent barEvent, object objParam) {
            switch(barEvent) {
                case BarEvent.ColorChanged:
                    UpdateAppearance();
                    break;

                case BarEvent.Invalidate:
                    Flags |= BarFlags.LayoutPending;
                    break;

                case BarEvent.BestSize:
                {
                    BarBestSize rc = (BarBestSize)objParam;
                    rc.size = CalcSize(ref rc.sizeAvail);
                    break;
                }

                case BarEvent.PropertiesUpdated:
                    CheckAmbience();
                    break;
            }
            return 0;
        }

        /// <summary>
        /// State Far, or a captured child, means the pointer is over an open client. In that case
        /// hover tracking is updated, the hot track is cleared and the move is forwarded to that
        /// category's handler. Otherwise, with HotTracking set, captions get the hand cursor and
        /// are repainted only when the hovered caption changes.
        /// </summary>
        bool IDockableBarMouse.OnMouseMove(MouseEventArgs e) {
            if(MouseHandler != null && MouseHandler.OnMouseMove(e))
                return true;

            int index;
            TextAlignment state;
            Category currCat = FindCategory(e.X, e.Y, out index, out state);
            Cursor cursor = Cursors.Arrow;
            if(state == CategBar.TextAlignment.Far || (Flags & BarFlags.ChildCaptured) != 0) {
                if(currCat != hoverCategory) {
                    hoverCategory = currCat;
                    if(hoverCategory.mouseHandler != null)
                        hoverCategory.mouseHandler.OnMouseEnter();
                }
                ClearHotTrack();
                if(currCat.mouseHandler != null)
                    currCat.mouseHandler.OnMouseMove(e);
            }
            else {
                LeaveHoverCategory();
                if((Flags & BarFlags.HotTracking) != 0) {
                    if(currCat != null)
                        cursor = Cursors.Hand;
                    if(currCat != lastHT) {
                        IGraphicsEx gx = PreparePaint(currCat, false);
                        PaintCategoryState(gx, lastHT, PainterItemStates.Normal);
                        PaintCategoryState(gx, currCat, PainterItemStates.HotTrack);
                        lastHT = currCat;
                        ((IDisposable)gx).Dispose();
                    }
                }
            }

            Control.Cursor = cursor;
            return true;
        }

        /// <summary>
        /// A press on a caption, not on a client, records downIndex and captures the mouse, and the
        /// caption is drawn pressed when Selectable is set. A captured child gives index -1, so no
        /// caption press starts. The event is forwarded only to an active category's handler.
        /// </summary>
        bool IDockableBarMouse.OnMouseDown(MouseEventArgs e) {
            if(MouseHandler != null && MouseHandler.OnMouseDown(e))
                return true;

            int i;
            TextAlignment state;
            Category cat = FindCategory(e.X, e.Y, out i, out state);
            if(state != CategBar.TextAlignment.Far && i != -1) {
                downIndex = i;
                Capture = true;
                Flags |= BarFlags.MouseCaptured;
                if((Flags & BarFlags.Selectable) != 0)
                    PaintCaption(downIndex, true);
            }

            if(cat == null || cat.mouseHandler == null || !cat.Active)
                return false;
            return cat.mouseHandler.OnMouseDown(e);
        }

        /// <summary>
        /// When a caption press is pending and no child has captured the mouse, capture is
        /// released. A release over the same caption activates it and raises events; elsewhere the
        /// pressed look is undone when Selectable is set. The up event is then forwarded even to an
        /// inactive category's handler.
        /// </summary>
        bool IDockableBarMouse.OnMouseUp(MouseEventArgs e) {
            if(MouseHandler != null && MouseHandler.OnMouseUp(e))
                return true;

            int i;
            TextAlignment state;
            Category cat = FindCategory(e.X, e.Y, out i, out state);
            if(downIndex != -1 && (Flags & BarFlags.ChildCaptured) == 0) {
                Capture = false;
                if(i == downIndex)
                    ActivateCategory(downIndex, false, true);
                else if((Flags & BarFlags.Selectable) != 0)
                    PaintCaption(downIndex, false);
                downIndex = -1;
            }

            if(cat == null || cat.mouseHandler == null)
                return false;
            return cat.mouseHandler.OnMouseUp(e);
        }

        void IDockableBarMouse.OnMouseEnter() {
            if(MouseHandler != null)
                MouseHandler.OnMouseEnter();
        }

        /// <summary>
        /// Ends hover tracking and the caption hot track, since the pointer has left the bar.
        /// </summary>
        void IDockableBarMouse.OnMouseLeave() {
            if(MouseHandler != null) MouseHandler.OnMouseLeave();

            LeaveHoverCategory();
            ClearHotTrack();
        }

        /// <summary>
        /// Cancels a captured child's own tracking as well as the bar's hot track.
        /// </summary>
        void IDockableBarMouse.OnCancel() {
            if(MouseHandler != null)
                MouseHandler.OnCancel();
            if(captureChild != null)
                captureChild.mouseHandler.OnCancel();
            ClearHotTrack();
        }

        void IDockableBarMouse.OnMouseHover() {
            if(MouseHandler != null) MouseHandler.OnMouseHover();
        }

        void ICategoryBar.SendClick(Category cat, ICategoryObject obj, CategoryEvent e, int x, int y) {
            RaiseClick(cat, obj, e, x, y);
        }

        void ICategoryBar.SendPaint(IGraphicsEx gx, Rectangle r, ICategoryObject obj, CategoryPaint paint) {
            RaisePaint(gx, ref r, obj, paint);
        }

        object ICategoryBar.Control {
            get {
                return Control;
            }
        }

        /// <summary>
        /// Falls back to the bar's BackColor when no inside color is set.
        /// </summary>
        Color ICategoryBar.InsideColor {
            get {
                return colors.InsideColor.IsEmpty ? BackColor : colors.InsideColor;
            }
        }

        object ICategoryBar.Cursor {
            get {
                return Control.Cursor;
            }
            set {
                Control.Cursor = (Cursor)value;
            }
        }

        void ICategoryBar.InvalidateRect(Rectangle r) {
            Control.Invalidate(r);
        }

        private void Update() {
            Control.Update();
        }
        /// <summary>
        /// The flag and captureChild change together before the control capture is set. While
        /// captured, FindCategory sends every mouse position to this category.
        /// </summary>
        void ICategoryBar.CaptureChild(bool capture, Category c) {
            if(capture) {
                Flags |= BarFlags.ChildCaptured;
                captureChild = c;
            }
            else {
                Flags &= ~BarFlags.ChildCaptured;
                captureChild = null;
            }
            base.Capture = capture;
        }

        IUIPaint ICategoryBar.UIPaintSmall {
            get {
                // Created on first use. Without an image, the embedded bitmap resource
                // Icons.Small.bmp is loaded relative to this type, its top-left pixel color is
                // made transparent, and it is used as 16 by 16 cells.
                if(SmallUIPaint == null) {
                    if(imageSmall == null) {
                        Bitmap b = new Bitmap(GetType(), "Icons.Small.bmp");
                        b.MakeTransparent(b.GetPixel(0, 0));
                        imageSmall = b;
                    }

                    SmallUIPaint = new PaintXP();
                    SmallUIPaint.SetImage(imageSmall, 16, 16);
                }
                return SmallUIPaint;
            }
        }

        IUIPaint ICategoryBar.UIPaintBig {
            get {
                // Same lazy path as UIPaintSmall, using Icons.Big.bmp and 32 by 32 cells.
                if(BigUIPaint == null) {
                    if(imageBig == null) {
                        System.Drawing.Bitmap b = new System.Drawing.Bitmap(GetType(), "Icons.Big.bmp");
                        b.MakeTransparent(b.GetPixel(0, 0));
                        imageBig = b;
                    }

                    BigUIPaint = new PaintXP();
                    BigUIPaint.SetImage(imageBig, 32, 32);
                }
                return BigUIPaint;
            }
        }

        IGraphicsEx ICategoryBar.CreateGraphicsExt(Category cat) {
            // The returned graphics are clipped to the category's client bounds.
            return PreparePaint(cat, true);
        }
        void ICategoryBar.Update() {
            Update();
        }

        IDockableBarMouse ICategoryBar.MouseListener {
            set {
                MouseHandler = value;
            }

            get {
                return MouseHandler;
            }
        }

        void ICategoryBar.UpdateScroll(bool repaint) {
            // Repaints only when asked; with false this does nothing.
            if(repaint) RedrawBar();
        }

        ILinkHost ICategoryBar.LinkHost {
            get {
                return Ambient as ILinkHost;
            }
        }

        IExtensionX ICategoryBar.OwnerExtension {
            get {
                return ownerExt;
            }
            set {
                ownerExt = value;
            }
        }

        void ICategoryBar.UpdateSize() {
            ((IAmbient)Ambient).UpdateScaleInfo(null, false, Rectangle.Empty);
        }

        /// <summary>
        /// Null, selected and hidden categories are skipped, so the selected caption is never drawn
        /// hot-tracked.
        /// </summary>
        private void PaintCategoryState(IGraphicsEx gx, Category cat, PainterItemStates state) {
            if(cat == null || (selectedIndex != -1 && cat == categories[selectedIndex]) || !cat.Visible)
                return;
            ColorButton cc = cat.colorButton;
            if(cc == null) cc = colors;
            Rectangle r = CaptionRect(cat);

            painter.PaintItem(gx, r, cat.bounds, cat, cc, state, new Size(r.Width, ItemHeight));
        }

        // notifies the client of the hovered category that the mouse has left
        private void LeaveHoverCategory() {
            if(hoverCategory != null) {
                if(hoverCategory.mouseHandler != null)
                    hoverCategory.mouseHandler.OnMouseLeave();
                hoverCategory = null;
            }
        }

        // repaints the hot tracked caption in its normal state
        private void ClearHotTrack() {
            if(lastHT != null) {
                IGraphicsEx gx = PreparePaint(null, false);
                PaintCategoryState(gx, lastHT, PainterItemStates.Normal);
                ((IDisposable)gx).Dispose();
                lastHT = null;
            }
        }

        /// <summary>
        /// The caller disposes the result. It is clipped only when clip is true and a category is
        /// given.
        /// </summary>
        private IGraphicsEx PreparePaint(Category cat, bool clip) {
            IGraphicsEx gx = CreateGraphics();
            if(clip && cat != null)
                gx.Clip = new Region(cat.bounds);
            return gx;
        }

        ICategoryBarPainter ICategoryBar.Painter {
            get {
                return painter;
            }
            // Only active clients get the new painter here; others get it from ShowCategory when
            // they open. When the bar is visible, metrics, layout and drawing are redone on the
            // paint rectangle.
            set {
                painter = value;
                for(int i = 0; i < categories.Count; i++) {
                    Category cat = categories[i];
                    if(cat.Active)
                        cat.Client.Painter = value;
                }
                CheckAmbience();
                if(Visible) {
                    RecalculateMetrics();
                    LayoutCategories(PaintRectangle);
                    RedrawBar();
                }
            }
        }

        /// <summary>
        /// The painter and every active client that implements IAmbientNotification receive the
        /// ambient colors.
        /// </summary>
        private void CheckAmbience() {
            IAmbientNotification inot = painter as IAmbientNotification;
            if(inot != null)
                inot.UpdateColors(Ambient);
            for(int no = 0; no < categories.Count; no++) {
                Category cat = categories[no];
                if(cat.Active) {
                    inot = cat.Client as IAmbientNotification;
                    if(inot != null)
                        inot.UpdateColors(Ambient);
                }
            }
        }

        /// <summary>
        /// Shows the category and lays out again, but UpdateScroll(false) does not repaint, so
        /// callers redraw themselves.
        /// </summary>
        internal void SetCategoryStateAndRedraw(Category cat, CategoryStates state, bool raise) {
            ShowCategory(cat, state, raise, true);
            LayoutCategories(PaintRectangle);
            ((ICategoryBar)this).UpdateScroll(false);
        }

        // collapses a category
        internal void SetCategoryState(Category cat, CategoryStates state, bool raise) {
            // Clearing Active2 comes first, then the client is told to activate with no owner bar.
            cat.flags &= ~Category.CategoryState.Active2;
            if(cat.client != null)
                cat.client.Activate(null, state, raise);
        }

        /// <summary>
        /// Shows each active category again, without events or color refresh, so its client picks
        /// up the current painter.
        /// </summary>
        private void ReactivateCategories() {
            for(int i = 0; i < categories.Count; i++) {
                Category cat = categories[i];
                if(cat.Active)
                    ShowCategory(cat, CategoryStates.Active, false, false);
            }
        }

        // checks the current selection: ensures that only one category of each group
        // is active and that a selected category exists
        private void CheckSelection() {
            // A group is a run of consecutive categories with the same group number, starting at a
            // visible member. In each run the first active visible member is kept and later active
            // ones are collapsed. For example, if indexes 0 to 2 share a group and 1 and 2 are
            // active, 1 stays open and 2 is collapsed.
            int count = categories.Count;
            int i = 0;
            while(i < count) {
                Category cat = categories[i];
                if(!cat.Visible) {
                    i++;
                    continue;
                }
                int group = cat.group;
                // Ungrouped active categories are shown again with a color refresh and take no
                // part in the group check.
                if(group == -1) {
                    if(cat.Active)
                        ShowCategory(cat, CategoryStates.Active, false, true);
                    i++;
                    continue;
                }
                int active = cat.Active ? i : -1;
                int next = i + 1;
                for(; next < count; next++) {
                    Category other = categories[next];
                    // The run ends at the first category whose group differs, whether or not that
                    // category is visible.
                    if(other.group != group) break;
                    if(!other.Visible || !other.Active) continue;
                    if(active == -1)
                        active = next;
                    else SetCategoryState(other, CategoryStates.None, false);
                }
                // If no member of the run is active, the run's first category is opened. The first
                // run checked also supplies selectedIndex when none is set.
                if(active == -1) {
                    active = i;
                    ShowCategory(cat, CategoryStates.Active, false, true);
                }
                if(selectedIndex == -1)
                    selectedIndex = active;
                i = next;
            }
        }

        // activates (or, outside groups, toggles) the category with the given index
        internal void ActivateCategory(int index, bool noRedraw, bool raise) {
            // An active ungrouped category toggles closed. An active grouped one returns at once,
            // with no redraw or event. Otherwise the first other active member of the same group
            // is collapsed, and the new one is selected, shown and laid out.
            int count = categories.Count;
            // An index past the end is ignored. A negative index clears the selection.
            if(index >= count)
                return;
            if(index < 0) {
                selectedIndex = -1;
                if(!noRedraw)
                    RedrawBar();
                return;
            }
            Category cat = categories[index];
            bool activate = true;
            if(cat.group == -1) {
                if(cat.Active) {
                    SetCategoryState(cat, CategoryStates.None, raise);
                    activate = false;
                }
            }
            else {
                if(cat.Active)
                    return;
                for(int i = 0; i < count; i++) {
                    Category other = categories[i];
                    if(other.Active && other.group == cat.group) {
                        SetCategoryState(other, CategoryStates.None, raise);
                        break;
                    }
                }
            }

            if(activate) {
                selectedIndex = index;
                SetCategoryStateAndRedraw(cat, CategoryStates.Active, raise);
            }
            else {
                // After a collapse the selection moves to the highest index still active. When
                // none is active, selectedIndex keeps its old value.
                for(int i = 0; i < count; i++) {
                    if(categories[i].Active)
                        selectedIndex = i;
                }
                LayoutCategories(PaintRectangle);
            }

            if(!noRedraw)
                RedrawBar();
            // The CategoryChanged event reports the category that was toggled or opened.
            if(raise)
                RaiseClick(cat, null, CategoryEvent.CategoryChanged, 0, 0);
        }

        // sets Active and activates the client with the current painter
        private void ShowCategory(Category cat, CategoryStates state, bool raise, bool refresh) {
            // The painter is set before Activate so the client measures and draws with it. With
            // refresh, the ambient colors are also pushed to the client.
            cat.flags |= Category.CategoryState.Active2;
            ICategory client = cat.client;
            client.Painter = painter;
            client.Activate(this, state, raise);
            if(refresh) {
                IAmbientNotification inot = client as IAmbientNotification;
                if(inot != null) inot.UpdateColors(Ambient);
            }
        }

        // fits category into rectangle
        private void PlaceCategory(Category cat, Rectangle r) {
            // The rectangle is shrunk by borderGap, then the painter adjusts it for a child area.
            // The result is stored both on the category, for hit tests and clipping, and on the
            // client.
            r.Inflate(-borderGap, -borderGap);
            r = painter.AdjustRect(PainterRect.Child, r);
            cat.bounds = r;
            cat.Client.Bounds = r;
        }

        // lays out categories: ungrouped ones get their own height,
        // grouped ones share the remaining space
        private void LayoutCategories(Rectangle captRect) {
            // The first pass subtracts extraHeight for each visible category and the stored height
            // of each active ungrouped one, and counts active grouped ones. For example, height
            // 300, three visible categories with extraHeight 26, one ungrouped of height 60 and
            // two grouped leaves 162, so each grouped one gets 81. If the remainder goes negative,
            // it becomes 0 with one share and counting stops.
            if(captRect.IsEmpty)
                return;

            captRect = ClientToCaption(captRect);
            captRect = painter.AdjustRect(PainterRect.Bottom, captRect);
            int available = captRect.Height;
            int shared = 0;
            for(int i = 0; i < categories.Count; i++) {
                Category c = categories[i];
                if(!c.Visible) continue;
                if(c.Active) {
                    if(c.group == -1)
                        available -= c.size.Height;
                    else shared++;
                }
                available -= extraHeight;
                if(available < 0) {
                    available = 0;
                    shared = 1;
                    break;
                }
            }

            int top = captRect.Top;
            for(int i = 0; i < categories.Count; i++) {
                Category c = categories[i];
                if(!c.Visible) continue;
                // Each visible category's caption starts at the running top, and its client begins
                // ItemHeight below that.
                c.order = top;
                if(c.Active) {
                    int height = c.group == -1 ? c.size.Height : available / shared;
                    PlaceCategory(c, new Rectangle(captRect.X, top + ItemHeight, captRect.Width, height));
                    RaiseResize(c);
                    // extraHeight already includes ItemHeight, so after an open category top moves
                    // past its caption, client and extra space.
                    top += height + extraHeight;
                }
                else top += extraHeight;
            }
        }

        // checks if mouse is over the caption or the client of a category
        private bool CheckCategory(Category cat, int x, int y, ref TextAlignment state) {
            // A point at or above order misses. A caption hit gives Center2 only for enabled
            // categories that are collapsed or ungrouped, so an open group member's caption cannot
            // be clicked. A point inside an open client gives Far.
            bool active = cat.Active;
            if(y <= cat.order)
                return false;

            if(y < cat.order + ItemHeight && cat.Enabled && (!active || cat.group == -1)) {
                state = CategBar.TextAlignment.Center2;
                return true;
            }

            if(!active || !cat.bounds.Contains(x, y))
                return false;
            state = CategBar.TextAlignment.Far;
            return true;
        }

        private Category FindCategory(int curx, int cury, out int n, out TextAlignment state) {
            // A captured child wins with index -1, and points outside the caption area miss. The
            // cached last hit is tested before the scan, and a scan hit updates that cache.
            state = CategBar.TextAlignment.Near;
            n = -1;
            if(captureChild != null) {
                state = CategBar.TextAlignment.Far;
                return captureChild;
            }
            if(categories.Count == 0)
                return null;
            Rectangle r = ClientToCaption(PaintRectangle);
            if(!r.Contains(curx, cury))
                return null;
            if(activeHT != null && CheckCategory(activeHT, curx, cury, ref state)) {
                n = activeHTi;
                return activeHT;
            }
            int i = 0;
            foreach(Category c in categories) {
                // Categories are stacked top to bottom by order, so once the point lies above a
                // category's caption, no later category can match. A hidden category does not
                // take part in this early exit, because its stored order may be outdated.
                if(c.Visible && cury < c.order)
                    return null;
                if(c.Visible && CheckCategory(c, curx, cury, ref state)) {
                    activeHT = c;
                    activeHTi = i;
                    n = i;
                    return c;
                }
                i++;
            }
            return null;
        }

        private Rectangle CaptionRect(Category cat) {
            // The strip runs from the left gap to the right edge minus the right gap. With
            // PaintRectangle.Right at 200 and gaps of 4, X is 4 and Width is 192.
            Rectangle r = new Rectangle(0, cat.order, 0, ItemHeight);
            Rectangle rect = PaintRectangle;
            int width = rect.Right - borderGaps.Width;
            r.X = r.Left + borderGaps.Left;
            r.Width = width - r.X;
            return r;
        }

        // draws the caption of a category as pressed or released
        private void PaintCaption(int n, bool pressed) {
            // The caption is filled white, its face is painted in the pressed or normal frame
            // style, and the text is drawn in the active color when it is the selected caption.
            Rectangle r = CaptionRect(categories[n]);
            Category cat = categories[n];
            IGraphicsEx gx = PreparePaint(cat, false);
            gx.Graphics.FillRectangle(System.Drawing.Brushes.White, r);
            ColorButton cc = cat.colorButton;
            if(cc == null)
                cc = colors;
            cc.PaintFace(gx, ref r, pressed ? pressedStyles[(int)ActiveFrameStyle & 15] : ActiveFrameStyle,
                ItemStates.Visible | ItemStates.Enabled | ItemStates.Focused | ItemStates.Hot | ItemStates.Dragged);
            bool selected = n == selectedIndex;
            DrawCaption(gx, r, cat, cc, pressed, selected);
            ((IDisposable)gx).Dispose();
        }

        internal void DrawCaption(IGraphicsEx gx, Rectangle rect, Category cat,
            ColorButton colors, bool captionType, bool snap) {
            // snap selects ActiveTextColor; the text uses CaptionFont and the shared format.
            Color color = snap ? colors.ActiveTextColor : colors.TextColor;

            Brush brush = new SolidBrush(color);
            gx.DrawString(cat.text, CaptionFont, brush, (RectangleF)rect, format);
            brush.Dispose();
        }

        internal void RecalculateMetrics() {
            IGraphicsEx gx = PreparePaint(null, false);
            // The height of ItemFont is measured on the bar's own graphics. Without a painter
            // ItemHeight and extraHeight stay as they were.
            int fontHeight = (int)ItemFont.GetHeight(gx.Graphics);
            ((IDisposable)gx).Dispose();
            if(painter != null) {
                PainterSizes sizes = new PainterSizes();
                painter.Recalculate(fontHeight, ref sizes);
                ItemHeight = sizes.ItemHeight;
                extraHeight = ItemHeight + sizes.ExtraSpace + ButtonSpacing.Height;
            }
        }

        /// <summary>
        /// Exposes the bar's own BackColor through the interface.
        /// </summary>
        Color ICategoryBar.BackColor {
            get {
                return BackColor;
            }
        }
    }
}
