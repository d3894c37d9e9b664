/*
 * Internal rendering and binding contracts. A rendering context reports sizes through ISizeLink,
 * an IRenderingSystemFactory turns such a link into an IRenderingSystem, and that system converts
 * between user and system coordinates and exposes its IRenderingBorder. Digital display goes
 * through IDigitalAdapter, whose factory builds a graphical node for each character or separator.
 * Data binding goes through IPlatformBindingAdapter, which lists, adds and removes
 * IPlatformBinding entries for properties taken from an IBindablePropertyProvider.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge
{
    internal interface IBindablePropertyProvider
    {
        BindablePropertyDescriptor[] GetBindableProperties();
    }

    internal interface IDigitalAdapter
    {
        IDigitalCharacterFactory CreateFactory();
        bool IsSeparatorCharacter(char c);
        CharacterSets SupportedCharacterSet { get; }
        DigitalAppearance Container { get; }
    }

    /// <summary>
    /// The factory is IDisposable, so a factory obtained from CreateFactory needs a Dispose call
    /// once character creation is done.
    /// </summary>
    internal interface IDigitalCharacterFactory : IDisposable
    {
        Tree.GraphicalNode CreateCharacter(char c);
        Tree.GraphicalNode CreateCharacterSeparator(char c);
        float HeightByWidthRatio { get; }
    }

    internal interface IModifiedPropertyFieldAccessor
    {
        Type ModifiedPropertiesType { get; }
        int ModifiedPropertiesField { get; set; }
        SysaVo.WinForms.Internal.IPersistable SerializedElement { get; }
    }

    internal interface IPlatformBinding
    {
        object UnderlyingBinding { get; }
        string PropertyName { get; }
        BindingState State { get; }
    }

    internal interface IPlatformBindingAdapter
    {
        IPlatformBinding[] GetAllBindings();
        void RemoveBinding(IPlatformBinding binding);
        void AddBinding(BindablePropertyDescriptor property, object dataSource, string dataMember);
        void AddBindingExpression(BindablePropertyDescriptor property, string expression);
        IBindablePropertyProvider BindablePropertyProvider { get; }
    }

    internal interface IRenderingBorder
    {
        bool BorderVisible { get; }
        Customization.IMetaDataBorder MetaData { get; }
        Tree.LocalImageCache Cache { get; }
        /// <summary>
        /// Returns another IRenderingBorder, so borders can be nested one inside another.
        /// </summary>
        IRenderingBorder OuterBorder { get; }
        SizeF InnerBorderSize { get; }
        Customization.Orientation Orientation { get; }
    }

    /// <summary>
    /// Because it extends ISizeLink, every context also reports Size, ActualSize and
    /// LicensingMessageHeight, and it raises Resize for listeners.
    /// </summary>
    internal interface IRenderingContext : ISizeLink, IDisposable
    {
        bool IsAliasedEdgeRecommended { get; }
        bool SupportOptimizedInvalidation { get; }
        SysaVo.WinForms.Internal.IGraphicsEx CreateInvalidationGraphics();
        void Invalidate(Rectangle rect);
        void Invalidate();
        bool HandleBackgroundDrawing { get; }
        event EventHandler Resize;
        bool IsInitialized { get; }
    }

    internal interface IRenderingSystem : IDisposable
    {
        IRenderingBorder Border { get; }
        Size ContextSize { get; }
        PointF ToSystemPoint(PointF userPt);
        PointF ToUserPoint(PointF systemPt);
        float ToSystemHeight(float userHeight);
        float ToSystemWidth(float userWidth);
        /// <summary>
        /// The converters come in matched ToSystem… and ToUser… pairs for points, heights, widths
        /// and sizes, so a value can be mapped across and back.
        /// </summary>
        SizeF ToSystemSize(SizeF userSize);
        float ToUserHeight(float systemHeight);
        float ToUserWidth(float systemWidth);
        SizeF ToUserSize(SizeF systemSize);
        RectangleF PhysicalBoundingBox { get; }
        RectangleF BorderBoundingBox { get; }
        RectangleF UserBoundingBox { get; }
        Matrix CreateInitialTransform();
        PointF UserCenter { get; }
        Customization.Orientation Orientation { get; }
        float FontFactorSize { get; }
    }

    internal interface IRenderingSystemFactory
    {
        /// <summary>
        /// Takes an ISizeLink, the size source that IRenderingContext also implements, rather than
        /// a fixed Size.
        /// </summary>
        IRenderingSystem CreateRenderingSystem(ISizeLink contextSize);
    }

    internal interface ISizeLink
    {
        Size Size { get; }
        Size ActualSize { get; }
        int LicensingMessageHeight { get; }
    }
}
