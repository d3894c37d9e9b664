using System;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// Smoothing options of an <see cref="IGraphicsEx"/>. GraphicsEx applies Fill, Border and
    /// SmoothDefault to the smoothing mode and TextSystem, Text and TextAntiAlias (in that order of
    /// priority) to the text rendering hint; the remaining bits are carried along for the callers
    /// that mask and restore them.
    /// </summary>
    [Flags]
    public enum SmoothFlags
    {
        None = 0,
        Fill = 0x0001,
        Border = 0x0002,
        SmoothDefault = 0x0004,
        Text = 0x0010,
        TextAntiAlias = 0x0020,
        TextSystem = 0x0040,
        NakedObjects = 0x0100,
        Internal = 0x0200,
        Px = 0x0400,
        InterpolationHighQuality = 0x0800,
        AntialiasingHighQuality = 0x1000,

        Smooth = Fill | Border,
        Antialiasing = Fill | Border,
        GraphicsSmooth = Fill | Border,
        GraphicAntialiasBestQuality = Fill | Border,
        GraphicAntialiasLowQuality = SmoothDefault,
        HighQuality = Fill | Border | TextAntiAlias,
        TextSmooth = TextAntiAlias,
        TextAntialiasAlways = TextAntiAlias,
        TextAntialiasNever = None,
        TextStyleMask = Text | TextAntiAlias | TextSystem,
    }

    /// <summary>
    /// What an <see cref="IGraphicsEx"/> can do beyond plain GDI+ painting.
    /// </summary>
    [Flags]
    public enum GraphicsCapabilities
    {
        None = 0,
    }

    /// <summary>
    /// Options passed to <see cref="IGraphicsEx.BeginPaint"/>.
    /// </summary>
    [Flags]
    public enum GraphicsPaintFlags
    {
        None = 0,
    }

    /// <summary>
    /// The item changed by <see cref="IGraphicsEx.ChangeItem"/>.
    /// </summary>
    public enum GraphicsItem
    {
        /// <summary>A GraphicsEx.OpacityMaskInfo starts a mask; null ends the latest one.</summary>
        OpacityMask,
        BrushForPen,
    }
}
