using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms
{
    /// <summary>
    /// A bar that docks to an edge of its host control and paints itself inside an optional
    /// border. Derived bars paint their client area in PaintClient, receive size, colour and
    /// best-size notifications in OnBarEvent, and take the mouse through IDockableBarMouse.
    /// The host's colours come from the ambient: the parent when it is an IAmbient, otherwise
    /// the bar's own colours.
    /// </summary>
    public abstract class DockableBar : Control
    {
        private readonly ElementColor borderElement;
        private readonly BarAmbient ownAmbient;
        private DockBorder border;
        private int zOrder;
        private bool mouseDown;
        private bool inMouseUp;

        /// <summary>
        /// borderElement is the ambient element whose colour the border is drawn in.
        /// </summary>
        protected DockableBar(ElementColor borderElement)
        {
            this.borderElement = borderElement;
            ownAmbient = new BarAmbient(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer
                | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            border = DefaultDockBorder;
            Dock = DefaultDock;
        }

        /// <summary>
        /// The control the bar is drawn in and takes its input from: the bar itself.
        /// </summary>
        [Browsable(false)]
        public Control Control
        {
            get { return this; }
        }

        /// <summary>
        /// Where the bar's colours come from.
        /// </summary>
        [Browsable(false)]
        protected IAmbientDisplay Ambient
        {
            get
            {
                IAmbient host = Parent as IAmbient;
                return host != null ? host : (IAmbientDisplay)ownAmbient;
            }
        }

        public DockBorder Border
        {
            get { return border; }
            set
            {
                if (border == value)
                    return;
                border = value;
                OnBarEvent(BarEvent.Invalidate, null);
                Repaint();
            }
        }

        public new DockArea Dock
        {
            get
            {
                switch (base.Dock)
                {
                    case DockStyle.Top: return DockArea.Top;
                    case DockStyle.Bottom: return DockArea.Bottom;
                    case DockStyle.Left: return DockArea.Left;
                    case DockStyle.Right: return DockArea.Right;
                    case DockStyle.Fill: return DockArea.Fill;
                    default: return DockArea.None;
                }
            }
            set
            {
                switch (value)
                {
                    case DockArea.Top: base.Dock = DockStyle.Top; break;
                    case DockArea.Bottom: base.Dock = DockStyle.Bottom; break;
                    case DockArea.Left: base.Dock = DockStyle.Left; break;
                    case DockArea.Right: base.Dock = DockStyle.Right; break;
                    case DockArea.Fill: base.Dock = DockStyle.Fill; break;
                    default: base.Dock = DockStyle.None; break;
                }
            }
        }

        /// <summary>
        /// The bar's place among the bars of its host; it is persisted with the bar.
        /// </summary>
        [DefaultValue(0)]
        public int ZOrder
        {
            get { return zOrder; }
            set { zOrder = value; }
        }

        protected virtual DockArea DefaultDock
        {
            get { return DockArea.Top; }
        }

        protected virtual DockBorder DefaultDockBorder
        {
            get { return DockBorder.None; }
        }

        /// <summary>
        /// The client area inside the border.
        /// </summary>
        [Browsable(false)]
        public Rectangle PaintRectangle
        {
            get
            {
                Rectangle r = ClientRectangle;
                if (border != DockBorder.None)
                    r.Inflate(-1, -1);
                return r;
            }
        }

        /// <summary>
        /// A graphics to draw on the bar outside of painting; before the bar has a window it
        /// measures only. The caller disposes it.
        /// </summary>
        public new IGraphicsEx CreateGraphics()
        {
            if (!IsHandleCreated)
                return GraphicsEx.CreateMeasuringGraphics();
            return new GraphicsEx(base.CreateGraphics());
        }

        public void Repaint()
        {
            Invalidate();
        }

        /// <summary>
        /// Reads or writes the bar's own state: dock area, border and z-order.
        /// </summary>
        protected void Serialize(bool saving, IPersistBase pers)
        {
            Dock = (DockArea)pers.Serialize("Dock", (Enum)Dock, (Enum)DefaultDock);
            Border = (DockBorder)pers.Serialize("Border", (Enum)Border, (Enum)DefaultDockBorder);
            pers.Serialize("ZOrder", ref zOrder, 0);
        }

        /// <summary>
        /// Paints the client area (paintInfo.rClient); returns false to leave it to the bar, which
        /// then fills it with the back colour.
        /// </summary>
        protected abstract bool PaintClient(PaintBar paint, ref PaintInfo paintInfo);

        /// <summary>
        /// Handles a bar notification; the result is 0 when the bar has nothing to report.
        /// </summary>
        protected virtual int OnBarEvent(BarEvent barEvent, object objParam)
        {
            return 0;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            using (GraphicsEx gx = new GraphicsEx(e.Graphics, false))
            {
                PaintInfo info = new PaintInfo();
                info.gx = gx;
                info.rClient = PaintRectangle;
                if (!PaintClient(PaintBar.None, ref info))
                {
                    using (Brush brush = new SolidBrush(BackColor))
                        e.Graphics.FillRectangle(brush, info.rClient);
                }
                if (border != DockBorder.None)
                {
                    using (Pen pen = new Pen(Ambient.GetElementColor(borderElement)))
                        e.Graphics.DrawRectangle(pen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1);
                }
            }
            base.OnPaint(e);
        }

        /// <summary>
        /// With AutoSize, the bar's size is what it answers to BarEvent.BestSize for the room it
        /// has (a side the layout leaves open counts as the bar's current size).
        /// </summary>
        public override Size GetPreferredSize(Size proposedSize)
        {
            BarBestSize best = new BarBestSize();
            best.sizeAvail = new Size(proposedSize.Width > 0 && proposedSize.Width < int.MaxValue ? proposedSize.Width : Width,
                proposedSize.Height > 0 && proposedSize.Height < int.MaxValue ? proposedSize.Height : Height);
            OnBarEvent(BarEvent.BestSize, best);
            return best.size.IsEmpty ? base.GetPreferredSize(proposedSize) : best.size;
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            OnBarEvent(BarEvent.Invalidate, null);
            base.OnSizeChanged(e);
        }

        protected override void OnBackColorChanged(EventArgs e)
        {
            OnBarEvent(BarEvent.ColorChanged, null);
            base.OnBackColorChanged(e);
        }

        protected override void OnForeColorChanged(EventArgs e)
        {
            OnBarEvent(BarEvent.ColorChanged, null);
            base.OnForeColorChanged(e);
        }

        protected override void OnSystemColorsChanged(EventArgs e)
        {
            OnBarEvent(BarEvent.ColorChanged, null);
            base.OnSystemColorsChanged(e);
        }

        protected override void OnParentChanged(EventArgs e)
        {
            OnBarEvent(BarEvent.PropertiesUpdated, null);
            base.OnParentChanged(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            mouseDown = true;
            IDockableBarMouse mouse = this as IDockableBarMouse;
            if (mouse != null)
                mouse.OnMouseDown(e);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            IDockableBarMouse mouse = this as IDockableBarMouse;
            if (mouse != null)
                mouse.OnMouseMove(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            mouseDown = false;
            inMouseUp = true;
            try
            {
                IDockableBarMouse mouse = this as IDockableBarMouse;
                if (mouse != null)
                    mouse.OnMouseUp(e);
            }
            finally
            {
                inMouseUp = false;
            }
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            IDockableBarMouse mouse = this as IDockableBarMouse;
            if (mouse != null)
                mouse.OnMouseEnter();
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            IDockableBarMouse mouse = this as IDockableBarMouse;
            if (mouse != null)
                mouse.OnMouseLeave();
        }

        protected override void OnMouseHover(EventArgs e)
        {
            base.OnMouseHover(e);
            IDockableBarMouse mouse = this as IDockableBarMouse;
            if (mouse != null)
                mouse.OnMouseHover();
        }

        /// <summary>
        /// Losing the capture while a button is held (not through its release) cancels the
        /// mouse operation.
        /// </summary>
        protected override void OnMouseCaptureChanged(EventArgs e)
        {
            base.OnMouseCaptureChanged(e);
            if (!mouseDown || inMouseUp || Capture)
                return;
            mouseDown = false;
            IDockableBarMouse mouse = this as IDockableBarMouse;
            if (mouse != null)
                mouse.OnCancel();
        }

        /// <summary>
        /// The ambient of a bar whose parent is no IAmbient: the bar's own back and fore colours
        /// with the system's shades, and the parent's layout.
        /// </summary>
        private sealed class BarAmbient : IAmbient
        {
            private readonly DockableBar bar;

            internal BarAmbient(DockableBar bar)
            {
                this.bar = bar;
            }

            public Color GetElementColor(ElementColor element)
            {
                switch (element)
                {
                    case ElementColor.Face: return bar.BackColor;
                    case ElementColor.Text: return bar.ForeColor;
                    case ElementColor.Dark: return ControlPaint.Dark(bar.BackColor);
                    case ElementColor.FillDarkShadow: return ControlPaint.DarkDark(bar.BackColor);
                    default: return SystemColors.HotTrack;
                }
            }

            public void UpdateScaleInfo(object changedBar, bool repaint, Rectangle area)
            {
                if (bar.Parent != null)
                    bar.Parent.PerformLayout(bar, "Bounds");
                else if (bar.AutoSize)
                    bar.Size = bar.GetPreferredSize(bar.Size);
                if (repaint)
                {
                    if (area.IsEmpty)
                        bar.Invalidate();
                    else
                        bar.Invalidate(area);
                }
            }
        }
    }
}
