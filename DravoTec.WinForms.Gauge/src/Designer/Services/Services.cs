/*
 * Service contracts that let designer code and the gauge core work together without sharing
 * concrete types. Most members take elements as object and locate them either by a scale index
 * plus an element index or by a single index. Each interface carries a ServiceDescription
 * attribute naming its group from ServiceDescriptionType. An element implementing
 * IGaugeServiceProviderContainer hands out a provider, and IGaugeServiceProvider.GetService looks
 * up a service by its interface Type.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.IO;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Designer.Services
{
    /// <summary>
    /// The group names used by the ServiceDescription attribute on each interface below.
    /// </summary>
    internal enum ServiceDescriptionType
    {
        Core,
        Design,
        WebForms,
        WinForms
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface IAppliedStartAngleService
    {
        /// <summary>
        /// The start angle is resolved for one scale. results is an out parameter, so every
        /// implementation must assign it before returning the angle.
        /// </summary>
        float AppliedStartAngle(float startAngle, int scaleIndex, out string results);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface IAppliedSweepAngleService
    {
        /// <summary>
        /// Takes the start angle as well as the sweep angle. Besides the returned angle it hands
        /// back a text in results and a flag in sweepAngleInRange, and both out parameters must be
        /// set on every return path.
        /// </summary>
        float AppliedSweepAngle(float startAngle, float sweepAngle, int scaleIndex, out string results, out bool sweepAngleInRange);
    }

    /// <summary>
    /// Broad core contract for a gauge component: colors, size, environment flags, type tests on
    /// arbitrary objects, template import and export over streams, macro evaluation and
    /// data-binding helpers. The Is… tests take object so that callers can check an element without
    /// referencing its type.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Core)]
    [Obfuscation(Exclude = true)]
    internal interface IBaseGaugeCoreService
    {
        Color BackColor { get; }
        Color InsideBorderColor { get; }
        Color AlternateInsideBorderColor { get; }
        bool IsBorderVisible { get; }
        PointF DefaultAnnotationLocation { get; }
        void ExportToPng(Stream stream, Size size);
        Size Size { get; }
        bool AcceptNeedle { get; }
        string BaseGaugeRootNamespace { get; }
        IComponent Component { get; }
        IComponent RootComponent { get; }
        CultureInfo Culture { get; }
        bool HasPosition(object obj);
        bool HasCustomPosition(object obj);
        bool IsChildOfInnerGauge(object obj);
        bool IsTypeBaseGauge(Type type);
        bool IsBaseColorable(object obj);
        bool IsBorder(object obj);
        /// <summary>
        /// WinForms, WebForms, design time and Reporting Services are separate booleans, so each
        /// one is tested on its own.
        /// </summary>
        bool IsWinForms { get; }
        bool IsWebForms { get; }
        bool IsDesignTime { get; }
        bool IsReportingServices { get; }
        /// <summary>
        /// ExportTemplate and ImportTemplate form a matched pair: the same object argument and a
        /// Stream supplied by the caller.
        /// </summary>
        void ExportTemplate(object obj, Stream stream);
        void ImportTemplate(object obj, Stream stream);
        string EvaluateMacros(string text, object contextObject);
        object CreateInnerGauge(Type innerGaugeType);
        void CopySpacer(string spacerLocation);
        void AddDataBinding(object element, string propertyName, object dataSource, string dataMember);
        /// <summary>
        /// Returns both parts of a binding through out parameters, matching the dataSource and
        /// dataMember that AddDataBinding takes.
        /// </summary>
        void GetDataBinding(object element, string propertyName, out object dataSource, out string dataMember);
        string GetDataBindingExpression(object element, string propertyName);
        /// <summary>
        /// Together with GetDataBindingExpression this forms the expression pair, keyed by element
        /// and property name like the data-source pair.
        /// </summary>
        void AddBindingExpression(object element, string propertyName, string expression);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface ICustomLabelsService
    {
        /// <summary>
        /// Labels are read and written per scale index as an untyped Hashtable, so the key and
        /// value types are a convention that both sides must share.
        /// </summary>
        Hashtable GetCustomLabels(int scaleIndex);
        void SetCustomLabels(Hashtable customLabels, int scaleIndex);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.WebForms)]
    internal interface IDesignTimeUrlResolverService
    {
        /// <summary>
        /// Takes a URL together with the component it belongs to and returns a FileInfo.
        /// </summary>
        FileInfo ResolveUrl(IComponent component, string url);
    }

    [ServiceDescription(ServiceDescriptionType.Core)]
    [Obfuscation(Exclude = true)]
    internal interface IDigitalGaugeCoreService
    {
        /// <summary>
        /// Value is untyped, and FormattedValue supplies its text form.
        /// </summary>
        object Value { get; }
        string FormattedValue { get; }
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface IDrawingTraceService
    {
        void SetDefaultGraphics(Graphics g);
        void Reset();
        bool IsEnabled { get; }
    }

    /// <summary>
    /// Indicators are addressed by a (scaleIndex, indicatorIndex) pair. GetScaleCount and
    /// GetIndicatorCount(scaleIndex) give the counts, and GetIndicatorIndex maps an indicator
    /// object back to both indexes through out parameters.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    public interface IGaugeCoreService
    {
        int GetScaleCount();
        int GetScaleIndex(object scale);
        int GetIndicatorCount(int scaleIndex);
        bool IsDraggableIndicator(object indicator);
        void GetIndicatorIndex(object indicator, out int scaleIndex, out int indicatorIndex);
        bool IsMainIndicator(int scaleIndex, int indicatorIndex);
        object MainIndicator { get; }
        double GetValue(int scaleIndex, int indicatorIndex);
        string FormatValue(int scaleIndex, int indicatorIndex);
        /// <summary>
        /// MainValue is the only value here with a setter; the values of other indicators are read
        /// through GetValue by index.
        /// </summary>
        double MainValue { get; set; }
        Type[] ValidIndicatorTypes { get; }
        void CopyIndicatorProperties(object fromIndicator, object toIndicator);
        void AllowMainObjectRemoval(bool allow, object collection);
        /// <summary>
        /// IsIndicator is also declared on IGaugeTypeService, so either service can answer this
        /// test.
        /// </summary>
        bool IsIndicator(object obj);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    internal interface IGaugeFillerService
    {
        bool IsFiller(object obj);
        bool IsCustomOriginFiller(object filler);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    internal interface IGaugeFontService
    {
        /// <summary>
        /// Fonts travel as object: CreateFont takes both sizes as object, and GetFamily, GetSize
        /// and GetStyle read the three parts back from such an object.
        /// </summary>
        object CreateFont(string fontFamily, object fontSize, object fixedFontSize, FontStyle style);
        object CreateFixedSizeFont(string fontFamily, float fixedSize, FontStyle style);
        object DefaultFontSize { get; }
        object DefaultFixedFontSize { get; }
        FontStyle DefaultFontStyle { get; }
        FontFamily DefaultFontFamily { get; }
        FontFamily GetFamily(object obj);
        object GetSize(object obj);
        FontStyle GetStyle(object obj);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface IGaugeSectionService
    {
        /// <summary>
        /// Returns an int. GetSection and GetSectionIndex convert between a (scaleIndex,
        /// sectionIndex) pair and the section object.
        /// </summary>
        int AddNewSection(int scaleIndex);
        void GetSectionIndex(object section, out int scaleIndex, out int sectionIndex);
        object GetSection(int scaleIndex, int sectionIndex);
    }

    /// <summary>
    /// GetService takes the interface Type that is wanted, GetParametrizedService adds one extra
    /// argument, and CoreAssembly exposes an Assembly.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    [ServiceCore(true)]
    public interface IGaugeServiceProvider
    {
        object GetService(Type type);
        object GetParametrizedService(Type type, object parameter);
        Assembly CoreAssembly { get; }
    }

    /// <summary>
    /// GetProvider returns object, so the caller must cast the result before using it.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Core)]
    [ServiceCore(true)]
    public interface IGaugeServiceProviderContainer
    {
        object GetProvider();
    }

    /// <summary>
    /// Strip geometry is read and written per (scaleIndex, stripIndex). The setters take the new
    /// value first and the indexes after it.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    internal interface IGaugeStripService
    {
        int GetStripCount(int scaleIndex);
        int AddNewStrip(int scaleIndex);
        object GetStrip(int scaleIndex, int stripIndex);
        void GetStripIndex(object strip, out int scaleIndex, out int stripIndex);
        float GetStripThickness(int scaleIndex, int stripIndex);
        void SetStripThickness(float thickness, int scaleIndex, int stripIndex);
        float GetStripRadius(int scaleIndex, int stripIndex);
        void SetStripRadius(float radius, int scaleIndex, int stripIndex);
        /// <summary>
        /// The three type tests line up with the Solid, Gradient and Pattern values of
        /// StripFillType.
        /// </summary>
        bool IsGradientStrip(object strip);
        bool IsSolidStrip(object strip);
        bool IsPatternStrip(object strip);
    }

    /// <summary>
    /// Titles use a single index rather than a scale-bound pair. AddNewTitle returns an int, and
    /// GetTitleIndex and GetTitle convert between that index and the title object.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Design)]
    [Obfuscation(Exclude = true)]
    internal interface IGaugeTitleService
    {
        int AddNewTitle();
        PointF GetDefaultTitleLocation();
        void SetTitleLocation(PointF location, int titleIndex);
        int GetTitleIndex(object title);
        object GetTitle(int titleIndex);
    }

    [ServiceDescription(ServiceDescriptionType.Design)]
    [Obfuscation(Exclude = true)]
    internal interface IGaugeToolboxService
    {
        /// <summary>
        /// Looks up an image by Type.
        /// </summary>
        Image GetImage(Type type);
        Color TransparentColor { get; }
    }

    [ServiceDescription(ServiceDescriptionType.Core)]
    [Obfuscation(Exclude = true)]
    internal interface IGaugeTypeService
    {
        bool IsIndicator(object obj);
        bool IsTitle(object obj);
        bool IsRelatedToDigitalPanel(object obj);
    }

    [ServiceDescription(ServiceDescriptionType.Core)]
    [Obfuscation(Exclude = true)]
    internal interface IGaugeValueFormatService
    {
        bool IsCustomValueFormat(object obj);
    }

    /// <summary>
    /// DrawImage and SetImageLocation act on an image element passed as object.
    /// DrawCenteredImageFromStream instead reads from a Stream and takes a client size and a
    /// rendering flag.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    internal interface IImageService
    {
        void DrawImage(Graphics g, Rectangle bounds, object obj);
        void SetImageLocation(PointF location, object obj);
        bool IsCustomSize(object obj);
        bool IsStretch(object obj);
        object GetImage(int imageIndex);
        int GetImageIndex(object image);
        void DrawCenteredImageFromStream(Graphics g, SizeF clientSize, Stream stream, bool bitmapRendering);
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Core)]
    internal interface ILayoutService
    {
        bool HasAnchoredPoint(object obj);
    }

    /// <summary>
    /// Exposes only getters, so no member of this contract changes license state.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Design)]
    [Obfuscation(Exclude = true)]
    internal interface ILicensingService
    {
        bool Expires { get; }
        string Message { get; }
        bool Expired { get; }
        int DaysRemaining { get; }
        string Serial { get; }
        bool CanRetrieveLicense { get; }
    }

    /// <summary>
    /// Three read-only members: a float range given by Min and Max, and an int Precision.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Design)]
    [Obfuscation(Exclude = true)]
    internal interface IPercentageAttribute
    {
        float Min { get; }
        float Max { get; }
        int Precision { get; }
    }

    /// <summary>
    /// The same three angle-limit members also appear on IRenderingSystemService.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Design)]
    [Obfuscation(Exclude = true)]
    internal interface IRadialBorderService
    {
        bool IgnoreAllowableStartAndSweepAngle { get; }
        bool Visible { get; }
        float AllowableStartAngle { get; }
        float AllowableSweepAngle { get; }
    }

    /// <summary>
    /// Unlike IAppliedStartAngleService and IAppliedSweepAngleService, these take only a scale
    /// index and return no result text.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface IRadialScaleAppliedAnglesService
    {
        float AppliedStartAngle(int scaleIndex);
        float AppliedSweepAngle(int scaleIndex);
        void FixStartAngle(int scaleIndex);
    }

    /// <summary>
    /// Options are keyed by string name. The last method folds a StringCollection of such names
    /// into a single string.
    /// </summary>
    [ServiceDescription(ServiceDescriptionType.Design)]
    [Obfuscation(Exclude = true)]
    internal interface IRenderingOptionService
    {
        bool IsOptionInitiallyRendered(string option);
        void SetOption(string option, bool value);
        void MakeRenderingOptionVisible(object obj, string option, bool visible);
        string GetStylePerformanceContextFromRenderingOptions(StringCollection options);
    }

    /// <summary>
    /// Exposes a subset of the internal IRenderingSystem conversions: points in both directions,
    /// sizes only toward user space, and widths and heights only toward system space.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    public interface IRenderingSystemService
    {
        Matrix CreateInitialTransform();
        Size ContextSize { get; }
        PointF UserCenter { get; }
        RectangleF UserBoundingBox { get; }
        PointF ToSystemPoint(PointF pt);
        PointF ToUserPoint(PointF pt);
        SizeF ToUserSize(SizeF systemSize);
        float ToSystemWidth(float userWidth);
        float ToSystemHeight(float userHeight);
        bool IsVerticalRenderingSystem { get; }
        bool IsRadialRenderingSystem { get; }
        bool IgnoreAllowableStartAndSweepAngle { get; }
        float AllowableStartAngle { get; }
        float AllowableSweepAngle { get; }
    }

    /// <summary>
    /// GetStylesInCategory takes a category name, and GetStyleCategory maps a style object back to
    /// a name.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    public interface IStyleCategoryService
    {
        string[] Categories { get; }
        string GetStyleCategory(object style);
        object[] GetStylesInCategory(string category);
        string Description { get; }
    }

    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    public interface IStyleEditorAttribute
    {
        string RenderingOptionServiceName { get; }
        int Columns { get; }
        int DisplayedRows { get; }
        float SvgRatioBetweenHeightAndWidth { get; }
        string[] RenderingOptions { get; }
    }

    /// <summary>
    /// GetIndexes returns the column and row of a style through out parameters. CurrentRow can be
    /// set, while RowCount is read-only.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.Design)]
    internal interface IStyleEditorService
    {
        void AddStyle(object style);
        void LoadStyles();
        Color FontColor(bool highlight);
        Color BackColor { get; }
        bool ContainsStyle(object style);
        void GetIndexes(object style, out int columnIndex, out int rowIndex);
        int CurrentRow { get; set; }
        int RowCount { get; }
        object SelectedStyle { get; set; }
        Size SubPanelSize { get; }
        void OnPaint(Graphics g);
        void OnMouseMove(Point pt);
        void InvalidateTree();
        void SetOptionVisibility(string option, bool visibility);
        string StylePerformanceContext { get; }
    }

    /// <summary>
    /// AppendVerbs returns void and adds its verbs to the collection passed in, rather than
    /// returning a new one.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [ServiceDescription(ServiceDescriptionType.WebForms)]
    internal interface IWebFormsGaugeControlDesignerService
    {
        string GetPersistInnerHtml(string sBase);
        void ReleaseResources();
        string GetDesignTimeHtml();
        void AppendVerbs(DesignerVerbCollection verbs);
        void ReplaceProperty(object objDesigner, IDictionary properties, string sName, Attribute[] attrExtra, bool bCopyAttributes, string sNewName);
    }
}
