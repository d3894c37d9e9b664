/*
 * Provides a drop-down button whose face shows the selected option's image, or its text when there
 * is no image, and whose pop-up panel lists the options in a grid. FillPanel builds one clickable
 * item per entry in Items, and a click sets SelectedValue and closes the panel. SelectedIndex and
 * SelectedValue both go through OnSelectedValueChanged, which copies the chosen image into
 * ButtonImage, raises SelectedValueChanged and repaints. DrawInnerImage reads ButtonImage first
 * and falls back to the option text only when it is null.
 */
namespace SysaVo.WinForms.Internal.UI {
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;
    using System.ComponentModel;
    
    [ToolboxItem(false)]
    public class DropDownImageButton : DropdownButton {
        
        /// <summary>
        /// Inner padding, in pixels, of the panel that holds the option items.
        /// </summary>
        private const int PANEL_ITEMS_PADDING = 2;
        
        /// <summary>
        /// Pop-up height in pixels above which FillPanel switches to a scrolling layout.
        /// </summary>
        private const int PANEL_MAX_HEIGHT = 200;
        
        private List<DropDownButtonOption> m_Items;
        
        private DropDownButtonOption m_SelectedItem;

        private EventHandler m_OnChange;

        private bool m_RespectImageSize;
        
        private int m_ItemsPerRow;
        
        private Image m_ButtonImage;
        
        public DropDownImageButton() : 
                base() {
            // Defaults to one column; FillPanel divides by this value, so it must stay positive.
            this.ItemsPerRow = 1;
        }
        
        protected DropDownButtonOption SelectedItem {
            get {
                return this.m_SelectedItem;
            }
        }
        
        protected virtual void OnSelectedValueChanged(object sender) {
            // A null selection keeps the previous ButtonImage, while a selected option without an
            // image clears it, so the face falls back to the option's text.
            if ((this.m_SelectedItem != null)) {
                this.ButtonImage = this.m_SelectedItem.Image;
            }
            if ((this.m_OnChange != null)) {
                this.m_OnChange(this, EventArgs.Empty);
            }
            this.Invalidate();
        }
        
        protected override void DrawInnerImage(System.Drawing.Graphics g, System.Drawing.Rectangle drawingRect, System.Drawing.Rectangle clipRectangle) {
            if (this.DesignMode) {
                return;
            }
            if ((this.ButtonImage != null)) {
                Rectangle rect;
                // With RespectImageSize the image keeps its own size, anchored at the top-left of
                // drawingRect; otherwise it is stretched to fill drawingRect.
                if (this.RespectImageSize) {
                    rect = new Rectangle(drawingRect.Location, this.ButtonImage.Size);
                }
                else {
                    rect = drawingRect;
                }
                g.DrawImage(this.ButtonImage, rect);
            }
            else if ((this.m_SelectedItem != null)) {
                if ((!string.IsNullOrEmpty(this.m_SelectedItem.Text))) {
                    SizeF size = g.MeasureString(this.m_SelectedItem.Text, ControlStyleUtils.UIFont);
                    // Centres the text vertically in clipRectangle: Y 0, height 25 and text height
                    // 14 give 0 + 12 - 7 = 5, because the half height uses integer division.
                    PointF pt = new PointF(drawingRect.X, (clipRectangle.Y 
                                    + ((clipRectangle.Height / 2) 
                                    - (size.Height / 2))));
                    // Text longer than drawingRect is wrapped or clipped by this layout rectangle.
                    size.Width = drawingRect.Width;
                    g.DrawString(this.m_SelectedItem.Text, ControlStyleUtils.UIFont, (this.Enabled ? SystemBrushes.ControlText : SystemBrushes.GrayText), new RectangleF(pt, size));
                }
            }
        }
        
        protected override void FillPanel() {
            int i = 0, width = 0, height = 0, j = 0;
            Panel temp_panel;
            // The panel is rebuilt on every fill, so changes to Items appear the next time it is
            // filled.
            this.Panel.Controls.Clear();
            temp_panel = new Panel();
            temp_panel.Dock = System.Windows.Forms.DockStyle.Fill;
            temp_panel.Padding = new Padding(DropDownImageButton.PANEL_ITEMS_PADDING);
            this.Panel.Controls.Add(temp_panel);
            foreach (DropDownButtonOption item in this.Items) {
                DropDownButtonItem il = new DropDownButtonItem(item);
                il.Location = new Point(0, il.Height * i++);
                // Each lambda captures its own loop item, so a click selects that item's value and
                // then closes the pop-up.
                EventHandler handler = new EventHandler((sender, e) => {
                    this.SelectedValue = il.Value;
                    this.Panel.Close();
                });
                    
                il.Click += handler;
                temp_panel.Controls.Add(il);
                // The largest item width and height become the uniform cell size of the grid.
                width = Math.Max(il.Width, width);
                height = Math.Max(il.Height, height);
            }
            this.Panel.BackColor = MenuColors.MenuBackNotSelected;
            // The panel is at least as wide as the button; three columns of 40-pixel cells give
            // 120.
            this.Panel.Width = Math.Max(this.Width, (width * this.ItemsPerRow));
            // The row count is rounded up and 6 pixels are added: 5 items, 2 per row and 20-pixel
            // cells give 20 * 3 + 6 = 66.
            this.Panel.Height = ((height 
                        * (int)Math.Ceiling(((decimal)(this.Items.Count /(decimal)this.ItemsPerRow)))) + 6);
            // When it is too tall, the item panel keeps its full height, docked to the top inside
            // an auto-scrolling panel, and the pop-up is clamped to PANEL_MAX_HEIGHT with only
            // vertical scrolling.
            if ((this.Panel.Height > DropDownImageButton.PANEL_MAX_HEIGHT)) {
                this.Panel.Controls.Remove(temp_panel);
                temp_panel.Dock = System.Windows.Forms.DockStyle.Top;
                temp_panel.Height = this.Panel.Height;
                Panel scroll_panel = new Panel();
                scroll_panel.Dock = System.Windows.Forms.DockStyle.Fill;
                scroll_panel.AutoScroll = true;
                scroll_panel.VerticalScroll.Enabled = true;
                scroll_panel.VerticalScroll.Visible = true;
                scroll_panel.HorizontalScroll.Enabled = false;
                scroll_panel.HorizontalScroll.Visible = false;
                scroll_panel.Controls.Add(temp_panel);
                this.Panel.Controls.Add(scroll_panel);
                this.Panel.Height = DropDownImageButton.PANEL_MAX_HEIGHT;
            }
            // This second pass lays the items out row by row, with i as the column and j as the
            // row; with two per row and 40x20 cells, the third item lands at (0, 20).
            i = 0;
            foreach (DropDownButtonItem item in temp_panel.Controls) {
                item.Location = new Point(i * width, j * height);
                // In a single column each item is stretched to the full panel width; otherwise it
                // gets the cell width.
                item.Width = (this.ItemsPerRow
                            == 1 ? this.Panel.Width : width);
                i++;
                i %= this.ItemsPerRow;
                if ((i == 0)) {
                    j++;
                }
            }
        }
        
        public bool RespectImageSize {
            get {
                return this.m_RespectImageSize;
            }
            set {
                this.m_RespectImageSize = value;
            }
        }
        
        public int ItemsPerRow {
            get {
                return this.m_ItemsPerRow;
            }
            set {
                this.m_ItemsPerRow = value;
            }
        }
        
        public Image ButtonImage {
            get {
                return this.m_ButtonImage;
            }
            set {
                this.m_ButtonImage = value;
            }
        }
        
        /// <summary>
        /// The add and remove accessors are lock-free: the compare-exchange retries with the
        /// freshly read delegate whenever another thread changed the field between the read and the
        /// swap.
        /// </summary>
        public event EventHandler SelectedValueChanged {
            add {
                EventHandler handler;
                EventHandler comparand;
                handler = this.m_OnChange;
                do {
                    comparand = handler;
                    handler = System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.m_OnChange, ((EventHandler)(System.Delegate.Combine(comparand, value))), comparand);
                }
                    while ((handler != comparand));
            }
            remove {
                EventHandler handler;
                EventHandler comparand;
                handler = this.m_OnChange;
                do {
                    comparand = handler;
                    handler = System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.m_OnChange, ((EventHandler)(System.Delegate.Remove(comparand, value))), comparand);
                }
                    while ((handler != comparand));
            }
        }
        
        public List<DropDownButtonOption> Items {
            get {
                if ((this.m_Items == null)) {
                    this.m_Items = new List<DropDownButtonOption>();
                }
                return this.m_Items;
            }
        }
        
        public int SelectedIndex {
            get {
                // Gives -1 when nothing is selected and Items holds no null entry.
                return this.Items.IndexOf(this.m_SelectedItem);
            }
            set {
                // An out-of-range index clears the selection instead of throwing, and the change
                // handler runs either way.
                if ((value < 0 
                            || (value >= this.Items.Count))) {
                    this.m_SelectedItem = null;
                }
                else {
                    this.m_SelectedItem = this.Items[value];
                }
                this.OnSelectedValueChanged(this.m_SelectedItem);
            }
        }
        
        [Browsable(false)]
        public object SelectedValue {
            get {
                if ((this.m_SelectedItem == null)) {
                    return null;
                }
                return this.m_SelectedItem.Value;
            }
            set {
                this.m_SelectedItem = null;
                foreach (DropDownButtonOption item in this.Items) {
                    // Options with a null Value are skipped, so assigning null always ends with
                    // nothing selected.
                    if ((item.Value == null)) {
                        continue;
                    }
                    // If values repeat, the first matching option wins.
                    if ((item.Value == value)) {
                        this.m_SelectedItem = item;
                        break;
                    }
                    if (item.Value.Equals(value)) {
                        this.m_SelectedItem = item;
                        break;
                    }
                }
                // The change is raised even when the selection is unchanged, so assigning the
                // current value still fires SelectedValueChanged.
                this.OnSelectedValueChanged(this.m_SelectedItem);
            }
        }
    }
}
