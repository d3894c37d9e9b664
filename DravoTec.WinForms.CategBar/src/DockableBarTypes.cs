using System;
using System.Drawing;
using System.Windows.Forms;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms
{
    /// <summary>
    /// The edge of its host a bar is docked to (None: placed freely, Fill: takes the rest of the
    /// host).
    /// </summary>
    public enum DockArea
    {
        None,
        Top,
        Bottom,
        Left,
        Right,
        Fill
    }

    /// <summary>
    /// The frame a bar draws around its client area.
    /// </summary>
    public enum DockBorder
    {
        None = 0,
        /// <summary>A one-pixel line.</summary>
        Single = 1
    }

    /// <summary>
    /// Notifications a bar receives through DockableBar.OnBarEvent.
    /// </summary>
    public enum BarEvent
    {
        /// <summary>The colours of the bar or of its ambient changed.</summary>
        ColorChanged,
        /// <summary>The bar's size changed, so its layout must be computed again.</summary>
        Invalidate,
        /// <summary>The host asks for the bar's size; the parameter is a BarBestSize to fill.</summary>
        BestSize,
        /// <summary>The ambient's properties changed (for example the bar got another host).</summary>
        PropertiesUpdated
    }

    /// <summary>
    /// How DockableBar.PaintClient is called.
    /// </summary>
    [Flags]
    public enum PaintBar
    {
        None = 0,
        /// <summary>The bar is printed, not drawn on screen.</summary>
        Printing = 0x0001
    }

    /// <summary>
    /// How an object value is persisted (see PersistBaseExtensions).
    /// </summary>
    [Flags]
    public enum ObjFlags
    {
        /// <summary>Objects nested in the object are persisted to any depth.</summary>
        InfiniteDepth = 0x0001,
        /// <summary>The object keeps its type: it is loaded into the instance it already is.</summary>
        LimitedPoly = 0x0002
    }

    /// <summary>
    /// What DockableBar.PaintClient draws with and into.
    /// </summary>
    public struct PaintInfo
    {
        public IGraphicsEx gx;
        /// <summary>The client area, inside the bar's border.</summary>
        public Rectangle rClient;
    }

    /// <summary>
    /// The parameter of BarEvent.BestSize: the size the host has room for, and the size the bar
    /// wants.
    /// </summary>
    public sealed class BarBestSize
    {
        public Size sizeAvail;
        public Size size;
    }

    /// <summary>
    /// Mouse input a bar (or a part of it) takes from its host control. The bool methods return
    /// true when they handled the event.
    /// </summary>
    public interface IDockableBarMouse
    {
        bool OnMouseDown(MouseEventArgs e);
        bool OnMouseMove(MouseEventArgs e);
        bool OnMouseUp(MouseEventArgs e);
        void OnMouseEnter();
        void OnMouseLeave();
        void OnMouseHover();
        /// <summary>A mouse operation ended without its release (the capture was lost).</summary>
        void OnCancel();
    }

    /// <summary>
    /// The host of a bar: its colours, and its layout of the bars it holds.
    /// </summary>
    public interface IAmbient : IAmbientDisplay
    {
        /// <summary>
        /// Lays the bars out again after a bar's size changed. bar is the bar that changed, or
        /// null for all; an empty area stands for the whole host.
        /// </summary>
        void UpdateScaleInfo(object bar, bool repaint, Rectangle area);
    }

    /// <summary>
    /// The extension object of the control that owns a bar (handed on to the bar's elements).
    /// </summary>
    public interface IExtensionX
    {
    }
}
