/*
 * Supplies the gauge designer with small service objects that answer questions about, and make
 * edits to, one gauge control. Requests arrive through IGaugeServiceProvider:
 * GetParametrizedService builds four kinds of service directly from a checked object[] argument,
 * and every other request, including GetService, goes through CreateService. CreateService uses
 * reflection to find a nested class for the requested interface and calls its single public
 * constructor. When that constructor takes one parameter more than the caller passed, the
 * provider's gauge is put in front of the arguments, and a gauge whose runtime type doesn't fit
 * that parameter yields null. Services written for a particular gauge type are therefore offered
 * only for that type. Most nested services keep the gauge they were built with and forward to its
 * scales, indicators, strips, titles, images, border or binding manager.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Reflection;
using System.Windows.Forms;

using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Designer.Services
{
    /// <summary>
    /// Each call creates a new service instance; nothing is cached, so two requests for the same
    /// interface return two distinct objects that share only the gauge.
    /// </summary>
    internal class GaugeServiceProvider : IGaugeServiceProvider
    {
        /// <summary>
        /// Gauge handed to every service constructor whose first parameter accepts it; it is also
        /// the source of CoreAssembly. It is set once and may be null, in which case CreateService
        /// skips its gauge-type check.
        /// </summary>
        private readonly BaseGauge m_gauge;

        public GaugeServiceProvider( BaseGauge gauge )
        {
            m_gauge = gauge;
        }

        /// <summary>
        /// Returns null when no nested class matches or when the gauge doesn't fit the
        /// constructor's extra first parameter. It throws ArgumentException when the matched class
        /// breaks the constructor rules below. Example: GetService(typeof(IGaugeFillerService))
        /// passes no parameters, GaugeFillerService(LinearGauge) has one, so the gauge is
        /// prepended; a gauge that isn't a LinearGauge gets null back.
        /// </summary>
        private object CreateService( Type serviceType, object[] parameters )
        {
            Type serviceImplType = null;

            // Both public and non-public nested classes are searched, since almost all service
            // implementations here are private. The first match ends the search.
            foreach ( Type nestedType in GetType().GetNestedTypes( BindingFlags.NonPublic | BindingFlags.Public ) )
            {
                // Matching goes through the requested type's Name string rather than Type
                // identity. Two interfaces with the same simple name in different namespaces would
                // be treated as the same service.
                Type[] interfaces = ShareUtils.FindInterfacesWithSameName( nestedType, serviceType.Name );
                if ( interfaces.Length > 0 ) {
                    serviceImplType = nestedType;
                    break;
                }
            }

            if ( serviceImplType == null ) {
                return null;
            }

            // GetConstructors without flags returns only public instance constructors, so a
            // protected constructor doesn't count toward the limit of one.
            ConstructorInfo[] ctrs = serviceImplType.GetConstructors( );

            // DefaultRenderingSystemService has two public constructors and would fail here, which
            // is one reason IRenderingSystemService is handled separately in
            // GetParametrizedService.
            if ( ctrs.Length != 1 ) {
                throw new ArgumentException( "The implementation of the service should have one constructor only." );
            }

            ConstructorInfo ctr = ctrs[0];

            ParameterInfo[] paramInfos = ctr.GetParameters( );

            // Two shapes are accepted: the constructor takes exactly the caller's arguments, or it
            // takes one leading extra parameter that is filled with the gauge.
            if ( paramInfos.Length != parameters.Length &&
                paramInfos.Length != parameters.Length + 1 ) {
                throw new ArgumentException( "Unmatched number of parameter." );
            }

            int offset = 0;
            bool isFirstParameterTypeOf_BaseGauge = false;
            // The extra leading parameter is assumed to be the gauge. If the gauge's runtime type
            // can't be assigned to it, null is returned instead of throwing, so a caller can probe
            // for type-specific services.
            if ( paramInfos.Length == parameters.Length + 1 ) {
                offset = offset + 1;
                isFirstParameterTypeOf_BaseGauge = true;

                if ( m_gauge != null && !paramInfos[0].ParameterType.IsAssignableFrom( m_gauge.GetType( ) ) )
                    return null;
            }

            // Types must match exactly: a caller argument of a derived type is rejected. A null
            // element in parameters makes GetType throw NullReferenceException.
            for ( int i = offset; i < paramInfos.Length; i++ ) {
                if ( paramInfos[i].ParameterType != parameters[i].GetType( ) ) {
                    throw new ArgumentException( "Unmatch parameter type." );
                }
            }

            // The argument list is the gauge (when the constructor wants it) followed by the
            // caller's parameters in their original order.
            List< object > paramList = new List< object >(); 
            if ( isFirstParameterTypeOf_BaseGauge ) {
                paramList.Add( m_gauge );
            }
            paramList.AddRange( parameters );

            // Any exception thrown by the service's own constructor reaches the caller wrapped in
            // TargetInvocationException, as usual for ConstructorInfo.Invoke.
            return ctr.Invoke( paramList.ToArray() );
        }

        #region IGaugeServiceProvider Members

        /// <summary>
        /// The requested interface is recognised by simple name. Rendering-system, style-editor,
        /// rendering-option and style-category services are built here with their own argument
        /// checks, and any other name falls back to the reflective CreateService with the unpacked
        /// array.
        /// </summary>
        object IGaugeServiceProvider.GetParametrizedService( Type type, object parameter )
        {
            if ( type == null ) {
                throw new ArgumentNullException( "type" );
            }

            if ( parameter == null ) {
                throw new ArgumentNullException( "parameter" );
            }

            // The single object parameter carries an argument list, so callers must box their
            // arguments in an object[] even for a single value.
            if ( !( parameter is object[] ) ) {
                throw new ArgumentException( "The parameter should be of type object[]." );
            }

            object[] parameters = ( object[] )parameter;
            
            // Expects { Control, bool }. The control's size drives the rendering system through
            // WinFormsSizeLink, and the bool chooses the radial variant, which forces a built-in
            // radial border, over one derived from the gauge's own rendering system.
            if ( type.Name == typeof( IRenderingSystemService ).Name ) 
            {
                if (parameters == null || parameters.Length != 2 ||
                    !(parameters[0] is Control) || !(parameters[1] is bool))
                {
                    throw new ArgumentException("The parameter is not correct.");
                }

                Control control = (Control)parameters[0];

                WinFormsSizeLink size = new WinFormsSizeLink(control, null);

                if ((bool)parameters[1])
                {
                    return new RadialRenderingSystemService(m_gauge, size);
                }
                else
                {
                    return new DefaultRenderingSystemService(m_gauge, size);
                }
            } 

            if ( type.Name == typeof( IStyleEditorService ).Name ) 
            {
                // Expects { Control, IStyleEditorAttribute or null, IColorable }; only the middle
                // element may be null.
                if ( parameters == null || parameters.Length != 3 || 
                    !( parameters[ 0 ] is Control ) || ( parameters[ 1 ] != null && !( parameters[ 1 ] is IStyleEditorAttribute) )
                    || !( parameters[ 2 ] is IColorable ) )
                {
                    throw new ArgumentException( "The parameters are not correct." );
                }

                return new StyleEditorService( ( Control )parameters[ 0 ],
                    ( IStyleEditorAttribute )parameters[ 1 ], 
                    ( IColorable )parameters[ 2 ] );
            }

            if ( type.Name == typeof( IRenderingOptionService ).Name ) 
            {
                // The single parameter is cast to string, so a non-string element throws
                // InvalidCastException before the comparison. Only "Border" is accepted, which
                // yields the border options service.
                if ( parameters == null || parameters.Length != 1 ||
                    ((string)parameters[0]) != "Border") {
                    throw new ArgumentException( "The parameters are not correct." );
                }

                return new BorderRenderingOptionService( m_gauge );
            }

            // Expects a single Type, handed to StyleCategoryService unchanged.
            if (type.Name == typeof(IStyleCategoryService).Name) 
            {
                 if ( parameters == null || parameters.Length != 1 ||
                    !(parameters[ 0 ] is Type)) {
                    throw new ArgumentException( "The parameters are not correct." );
                }

                return new StyleCategoryService((Type)parameters[0]);
            }

            return CreateService( type, parameters );
        }

        /// <summary>
        /// Equivalent to a parametrized request with an empty argument list, so only services whose
        /// constructor takes nothing or just the gauge can be obtained this way. The null check
        /// throws ArgumentNullException without a parameter name.
        /// </summary>
        object IGaugeServiceProvider.GetService( Type type )
        {
            if (type == null) {
                throw new ArgumentNullException( );
            }

            return CreateService( type, new object[ 0 ] );
        }

        /// <summary>
        /// The assembly that defines the gauge's runtime type; reading it needs a non-null gauge.
        /// </summary>
        System.Reflection.Assembly IGaugeServiceProvider.CoreAssembly
        {
            get { return m_gauge.GetType().Assembly; }
        }

        #endregion

        /// <summary>
        /// Has only the implicit parameterless constructor, so CreateService builds it with no
        /// arguments and it needs no gauge.
        /// </summary>
        private class GaugeTypeService : IGaugeTypeService
        {
            bool IGaugeTypeService.IsIndicator( object obj )
            {
                return obj is Indicator;
            }

            bool IGaugeTypeService.IsTitle( object obj )
            {
                return obj is Title;
            }

            /// <summary>
            /// True only for an IElement whose RelatedGauge is a DigitalPanel; any other object,
            /// including null, gives false.
            /// </summary>
            bool IGaugeTypeService.IsRelatedToDigitalPanel( object obj )
            {
                if ( obj is IElement )
                {
                    IElement element = ( IElement )obj;
                    return element.RelatedGauge is DigitalPanel;
                }

                return false;
            }
        }

        /// <summary>
        /// Thin wrapper over the gauge's License. The license is read again on every property
        /// access, so it reflects the gauge's current state.
        /// </summary>
        private class LicensingService : ILicensingService
        {
            private BaseGauge m_gauge;

            public LicensingService( BaseGauge gauge )
            {
                m_gauge = gauge;
            }

            private SysaVo.WinForms.Internal.ILicense GetLicense( )
            {
                return m_gauge.License;
            }

            #region ILicensingService Members

            bool ILicensingService.Expires
            {
                get { return GetLicense( ).Expires; }
            }

            string ILicensingService.Message
            {
                get { return GetLicense( ).Message; }
            }

            bool ILicensingService.Expired
            {
                get { return GetLicense( ).Expired; }
            }

            int ILicensingService.DaysRemaining
            {
                get { return GetLicense( ).DaysRemaining; }
            }

            string ILicensingService.Serial
            {
                get { return GetLicense( ).Serial; }
            }

            /// <summary>
            /// The one member that tolerates a missing license; the others read through GetLicense
            /// and would fail on null, so callers should check this first.
            /// </summary>
            bool ILicensingService.CanRetrieveLicense
            {
                get { return GetLicense( ) != null; }
            }

            #endregion
        }

        /// <summary>
        /// The constructor takes Gauge, so CreateService returns null for a BaseGauge that isn't a
        /// Gauge. Scale and indicator indexes are passed straight to the gauge's collections, so
        /// out-of-range values throw there.
        /// </summary>
        private class GaugeCoreService : IGaugeCoreService
        {
            private readonly Gauge m_gauge;

            public GaugeCoreService( Gauge gauge )
            {
                m_gauge = gauge;
            }

            #region IGaugeCoreService Members

            double IGaugeCoreService.GetValue( int scaleIndex, int indicatorIndex )
            {
                IIndicator indicator = m_gauge.GetScale( scaleIndex ).Indicators[ indicatorIndex ];
                return indicator.NumericalValue;
            }

            string IGaugeCoreService.FormatValue( int scaleIndex, int indicatorIndex )
            {
                Indicator indicator = m_gauge.GetScale( scaleIndex ).Indicators[ indicatorIndex ];
                // Formats the indicator's numeric value with that indicator's own Format, so each
                // indicator can show a different text for the same value.
                return indicator.Format.FormatValue( ( ( IIndicator )indicator ).NumericalValue );
            }

            /// <summary>
            /// Reads and writes the numeric value of the gauge itself, seen as an IIndicator,
            /// rather than of a specific scale indicator.
            /// </summary>
            double IGaugeCoreService.MainValue
            {
                get { return ( ( IIndicator )m_gauge ).NumericalValue; }
                set { ( ( IIndicator )m_gauge ).NumericalValue = value; }
            }

            bool IGaugeCoreService.IsMainIndicator( int scaleIndex, int indicatorIndex )
            {
                Indicator indicator = m_gauge.GetScale( scaleIndex ).Indicators[ indicatorIndex ];
                return indicator.Main;
            }

            int IGaugeCoreService.GetScaleCount( )
            {
                return m_gauge.GetScales( ).Count;
            }

            /// <summary>
            /// The argument is cast to IElementItem, so a non-matching object throws
            /// InvalidCastException, while an unknown element gives IndexOf's result.
            /// </summary>
            int IGaugeCoreService.GetScaleIndex( object scale )
            {
                return m_gauge.GetScales( ).IndexOf( ( IElementItem )scale );
            }

            /// <summary>
            /// The object must be an ElementItemCollection; the call only forwards the flag to that
            /// collection.
            /// </summary>
            void IGaugeCoreService.AllowMainObjectRemoval( bool allow, object collection )
            {
                ElementItemCollection items = ( ElementItemCollection )collection;
                items.AllowMainObjectRemoval( allow );
            }

            int IGaugeCoreService.GetIndicatorCount( int scaleIndex )
            {
                return m_gauge.GetScale( scaleIndex ).Indicators.Count;
            }

            /// <summary>
            /// Unlike IsIndicator below, which answers false, this throws for null or for a
            /// non-indicator.
            /// </summary>
            bool IGaugeCoreService.IsDraggableIndicator( object obj )
            {
                if ( obj == null ) {
                    throw new ArgumentNullException( "obj" );
                }

                if ( !( obj is Indicator ) ) {
                    throw new ArgumentException( "The object is not an indicator", "obj" );
                }

                Indicator indicator = ( Indicator )obj;
                return indicator.Draggable;
            }

            /// <summary>
            /// Walks scales and their indicators in order, counting positions. Example: with two
            /// indicators on scale 0 and the target second on scale 1, the counters end at scale 1,
            /// indicator 1. The search compares references.
            /// </summary>
            void IGaugeCoreService.GetIndicatorIndex( object indicator, out int scaleIndex, out int indicatorIndex )
            {
                scaleIndex = 0;
                indicatorIndex = 0;

                bool foundable = false;

                foreach ( Scale scale in m_gauge.GetScales() )
                {
                    foreach ( Indicator ind in scale.Indicators )
                    {
                        // A match returns at once with the current counters; the not-found
                        // handling below is reached only when the loops finish without a match.
                        if ( indicator == ind ) {
                            return;
                        }

                        indicatorIndex++;
                    }

                    // Moving to the next scale restarts the indicator position at 0, so
                    // indicatorIndex is relative to its own scale.
                    scaleIndex++;
                    indicatorIndex = 0;
                }

                // Reached only when no indicator matched, so the result is (-1, -1) in that case.
                if ( !foundable ) {
                    scaleIndex = -1;
                    indicatorIndex = -1;
                }
            }

            object IGaugeCoreService.MainIndicator
            {
                get { return m_gauge.MainIndicator; }
            }

            /// <summary>
            /// Valid types are derived from the runtime type of scale 0 alone, so the gauge must
            /// have at least one scale.
            /// </summary>
            Type[] IGaugeCoreService.ValidIndicatorTypes
            {
                get { return GaugeUtils.GetValidIndicatorTypes( m_gauge.GetScale(0).GetType() ); }
            }

            /// <summary>
            /// Copies the designer-editable indicator settings from one indicator onto another;
            /// both must be Indicator instances or ArgumentException is thrown.
            /// </summary>
            void IGaugeCoreService.CopyIndicatorProperties( object fromObj, object toObj )
            {
                if ( !( fromObj is Indicator ) || !( toObj is Indicator ) ) {
                    throw new ArgumentException( "From or To are not indicators." );
                }

                Indicator from = ( Indicator )fromObj;
                Indicator to = ( Indicator )toObj;

                // The color is copied only when the source reports a palette color; otherwise the
                // target keeps its own color.
                if ( from.IsPaletteColor() )
                    to.Color = from.Color;
                to.Draggable = from.Draggable;
                to.DraggableCursor = from.DraggableCursor;
                to.AnimationSpan = from.AnimationSpan;
                to.Main = from.Main;
                to.Snap = from.Snap;
                to.ToolTip = from.ToolTip;
                to.UseRangeColor = from.UseRangeColor;
                to.Value = from.Value;

                // Visibility is copied only when the source reports IsLinkedVisible; otherwise the
                // target keeps its own Visible value.
                if (from.IsLinkedVisible())
                    to.Visible = from.Visible;
            }

            /// <summary>
            /// Null gives false, and subclasses of Indicator count, since assignability rather than
            /// exact type is tested.
            /// </summary>
            bool IGaugeCoreService.IsIndicator( object obj )
            {
                if ( obj == null ) {
                    return false;
                }

                return typeof( Indicator ).IsAssignableFrom( obj.GetType() );
            }

            #endregion
        }

        /// <summary>
        /// Forwards every call to a wrapped IRenderingSystem. Converts between user coordinates and
        /// system (device) coordinates and exposes the orientation and radial-border angle limits.
        /// </summary>
        private class DefaultRenderingSystemService : IRenderingSystemService
        {
            private IRenderingSystem m_renderingSystem;

            /// <summary>
            /// Leaves the rendering system unset; a subclass using it must call SetRenderingSystem
            /// before any member is used.
            /// </summary>
            protected DefaultRenderingSystemService() { }

            public DefaultRenderingSystemService(IRenderingSystem renderingSystem)
            {
                m_renderingSystem = renderingSystem;
            }

            /// <summary>
            /// Builds a fresh rendering system from the gauge's current rendering system, sized by
            /// the given size link, so the gauge's own rendering system is left alone.
            /// </summary>
            public DefaultRenderingSystemService(BaseGauge gauge, ISizeLink size)
            {
                m_renderingSystem = gauge.RenderingSystem.CreateRenderingSystem(size);
            }

            /// <summary>
            /// Lets RadialRenderingSystemService install its system after running its own
            /// construction logic.
            /// </summary>
            internal void SetRenderingSystem(IRenderingSystem renderingSystem)
            { 
                m_renderingSystem = renderingSystem;
            }

            #region IRenderingSystemService Members

            Matrix IRenderingSystemService.CreateInitialTransform()
            {
                return m_renderingSystem.CreateInitialTransform( );
            }

            Size IRenderingSystemService.ContextSize
            {
                get { return m_renderingSystem.ContextSize; }
            }

            PointF IRenderingSystemService.UserCenter
            {
                get { return m_renderingSystem.UserCenter; }
            }

            RectangleF IRenderingSystemService.UserBoundingBox
            {
                get { return m_renderingSystem.UserBoundingBox; }
            }

            PointF IRenderingSystemService.ToSystemPoint( PointF pt )
            {
                return m_renderingSystem.ToSystemPoint( pt );
            }

            PointF IRenderingSystemService.ToUserPoint( PointF pt )
            {
                return m_renderingSystem.ToUserPoint( pt );
            }

            float IRenderingSystemService.ToSystemWidth( float userWidth )
            {
                return m_renderingSystem.ToSystemWidth( userWidth );
            }

            float IRenderingSystemService.ToSystemHeight( float userHeight )
            {
                return m_renderingSystem.ToSystemHeight( userHeight );
            }

            SizeF IRenderingSystemService.ToUserSize( SizeF systemSize )
            {
                return m_renderingSystem.ToUserSize( systemSize );
            }

            #endregion

            bool IRenderingSystemService.IsVerticalRenderingSystem
            {
                get { return m_renderingSystem.Orientation == DravoTec.WinForms.Gauge.Customization.Orientation.Vertical; }
            }

            /// <summary>
            /// True when the border's library metadata is radial border metadata, which is also
            /// what the three angle properties below require.
            /// </summary>
            bool IRenderingSystemService.IsRadialRenderingSystem
            {
                get { return m_renderingSystem.Border.MetaData is DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder; }
            }

            /// <summary>
            /// The angle properties throw InvalidOperationException when the border metadata isn't
            /// radial, so callers should check IsRadialRenderingSystem first.
            /// </summary>
            bool IRenderingSystemService.IgnoreAllowableStartAndSweepAngle
            {
                get 
                {
                    DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder radialProperties = m_renderingSystem.Border.MetaData as DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder;
                    if (radialProperties == null) {
                        throw new InvalidOperationException();
                    }

                    // A hidden border also counts as ignoring the limits, so the limits apply only
                    // to a visible border whose metadata enforces them.
                    return radialProperties.IgnoreAllowableStartAndSweepAngle || !m_renderingSystem.Border.BorderVisible;
                }
            }

            float IRenderingSystemService.AllowableStartAngle
            {
                get 
                {
                    DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder radialProperties = m_renderingSystem.Border.MetaData as DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder;
                    if (radialProperties == null) {
                        throw new InvalidOperationException();
                    }

                    return radialProperties.AllowableStartAngle;
                }
            }

            float IRenderingSystemService.AllowableSweepAngle
            {
                get 
                {
                    DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder radialProperties = m_renderingSystem.Border.MetaData as DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder;
                    if (radialProperties == null) {
                        throw new InvalidOperationException();
                    }

                    return radialProperties.AllowableSweepAngle;
                }
            }
        }

        /// <summary>
        /// A rendering system that doesn't depend on the gauge's own border. It pairs a built-in
        /// radial border style that ignores the allowable angles with the gauge's image cache.
        /// </summary>
        private class RadialRenderingSystemService : DefaultRenderingSystemService
        {
            public RadialRenderingSystemService(BaseGauge gauge, ISizeLink sizeLink)
            {
                DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder metaData = null;

                // Takes the first built-in radial border style whose library metadata ignores the
                // allowable start and sweep angles. If no style qualifies, metaData stays null and
                // is passed on as such.
                foreach (RadialBorderStyle style in DravoTec.WinForms.Gauge.Primitives.StyleUtils.GetBuiltInStyles(typeof(RadialBorderStyle)))
                {
                    DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder candidate = DravoTec.WinForms.Gauge.Customization.ResourceLibrary.Current.GetRadialBorder(style);
                    if (candidate.IgnoreAllowableStartAndSweepAngle) 
                    {
                        metaData = candidate;
                        break;
                    }
                }

                // ForcedRenderingBorder stands in for the gauge's border, so the factory sees a
                // visible, horizontal, radial border with no outer border.
                RadialRenderingSystemFactory factory = new RadialRenderingSystemFactory(
                    new ForcedRenderingBorder(metaData, gauge.Cache));

                this.SetRenderingSystem(factory.CreateRenderingSystem(sizeLink));
            }

            /// <summary>
            /// Minimal IRenderingBorder with fixed answers: always visible, horizontal, no outer
            /// border. InnerBorderSize throws NotImplementedException, so anything that reads it
            /// can't use this border.
            /// </summary>
            private class ForcedRenderingBorder : IRenderingBorder
            {
                private readonly DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder m_border;
                private readonly DravoTec.WinForms.Gauge.Tree.LocalImageCache m_cache;

                public ForcedRenderingBorder(DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder border, DravoTec.WinForms.Gauge.Tree.LocalImageCache cache)
                {
                    m_border = border;
                    m_cache = cache;
                }

                #region IRenderingBorder Members

                bool IRenderingBorder.BorderVisible { get { return true; } }
                DravoTec.WinForms.Gauge.Customization.IMetaDataBorder IRenderingBorder.MetaData { get { return m_border; } }
                DravoTec.WinForms.Gauge.Tree.LocalImageCache IRenderingBorder.Cache { get { return m_cache; } }
                IRenderingBorder IRenderingBorder.OuterBorder { get { return null; } }
                SizeF IRenderingBorder.InnerBorderSize { get { throw new NotImplementedException(); } }
                DravoTec.WinForms.Gauge.Customization.Orientation IRenderingBorder.Orientation { get { return DravoTec.WinForms.Gauge.Customization.Orientation.Horizontal; } } 

                #endregion
            }
        }

        /// <summary>
        /// The constructor takes RadialGauge, so CreateService offers this service only for radial
        /// gauges.
        /// </summary>
        private class RadialBorderService : IRadialBorderService
        {
            private readonly RadialGauge m_gauge;

            public RadialBorderService( RadialGauge gauge )
            {
                m_gauge = gauge;
            }

            /// <summary>
            /// Casts the border's library item to radial metadata; with a radial gauge the cast is
            /// expected to succeed, otherwise it throws InvalidCastException.
            /// </summary>
            private DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder LibrayItem
            {
                get
                {
                    return ( DravoTec.WinForms.Gauge.Customization.MetaDataRadialBorder)m_gauge.GetBorder().GetLibraryItem();
                }
            }

            #region IRadialBorderService Members

            bool IRadialBorderService.IgnoreAllowableStartAndSweepAngle { get { return LibrayItem.IgnoreAllowableStartAndSweepAngle; } }
            /// <summary>
            /// Reports the gauge's Border.Visible, while the angle members read the border's
            /// library metadata.
            /// </summary>
            bool IRadialBorderService.Visible { get { return m_gauge.Border.Visible; } }
            float IRadialBorderService.AllowableStartAngle { get { return LibrayItem.AllowableStartAngle; } }
            float IRadialBorderService.AllowableSweepAngle { get { return LibrayItem.AllowableSweepAngle; } }

            #endregion
        }

        /// <summary>
        /// Reads each radial scale's applied angles, which can differ from the angles the user set,
        /// and can copy the applied start angle back.
        /// </summary>
        private class RadialScaleAppliedAnglesService : IRadialScaleAppliedAnglesService
        {
            private readonly RadialGauge m_gauge;

            public RadialScaleAppliedAnglesService( RadialGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IRadialScaleAppliedAnglesService Members

            float IRadialScaleAppliedAnglesService.AppliedStartAngle( int scaleIndex )
            {
                return m_gauge.Scales[scaleIndex].AppliedStartAngle;
            }

            float IRadialScaleAppliedAnglesService.AppliedSweepAngle( int scaleIndex)
            {
                return m_gauge.Scales[scaleIndex].AppliedSweepAngle;
            }

            /// <summary>
            /// Writes the applied start angle into StartAngle and notifies of the component change
            /// only when the two differ, so an unchanged scale raises no change notification.
            /// </summary>
            void IRadialScaleAppliedAnglesService.FixStartAngle(int scaleIndex)
            {
                RadialScale radialScale = m_gauge.Scales[scaleIndex];
                if (radialScale.StartAngle != radialScale.AppliedStartAngle)
                {
                    radialScale.StartAngle = radialScale.AppliedStartAngle;
                    ShareUtils.NotifyComponentChange(m_gauge);
                }
            }

            #endregion
        }

        /// <summary>
        /// Previews the start angle a scale would actually get for a proposed value, without
        /// changing the scale.
        /// </summary>
        private class AppliedStartAngleService : IAppliedStartAngleService
        {
            private readonly RadialGauge m_gauge;

            public AppliedStartAngleService( RadialGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IAppliedStartAngleService Members

            /// <summary>
            /// The proposed start angle is paired with the scale's current applied sweep angle. The
            /// calculator's result flags are returned as text through results, and the calculated
            /// start angle is the return value.
            /// </summary>
            float IAppliedStartAngleService.AppliedStartAngle( float startAngle, int scaleIndex, out string results )
            {
                RadialScale scale = m_gauge.Scales[ scaleIndex ];
                AppliedAnglesCalculator calculator = new AppliedAnglesCalculator( 
                    new DefaultAppliedAngleInput( startAngle, scale.AppliedSweepAngle, scale ) );

                results = calculator.Results.ToString();
                return calculator.AppliedStartAngle;
            }

            #endregion
        }

        /// <summary>
        /// Previews the sweep angle a scale would get for a proposed start and sweep angle, without
        /// changing the scale.
        /// </summary>
        private class AppliedSweepAngleService : IAppliedSweepAngleService
        {
            private readonly RadialGauge m_gauge;

            public AppliedSweepAngleService( RadialGauge gauge ) 
            {
                m_gauge = gauge;
            }

            #region IAppliedSweepAngleService Members

            float IAppliedSweepAngleService.AppliedSweepAngle( float startAngle, float sweepAngle, int scaleIndex, out string results, out bool sweepAngleInRange )
            {
                RadialScale scale = m_gauge.Scales[ scaleIndex ];
                AppliedAnglesCalculator calculator = new AppliedAnglesCalculator( 
                    new DefaultAppliedAngleInput( startAngle, sweepAngle, scale ) );

                results = calculator.Results.ToString();
                // SweepAngleInRange is tested as a bit flag within the results, so other flags set
                // at the same time don't affect the answer.
                sweepAngleInRange = ( calculator.Results & AllowableAngleResults.SweepAngleInRange ) != 0;
                return calculator.AppliedSweepAngle;
            }

            #endregion
        }

        /// <summary>
        /// General designer queries about any gauge: colors, border, culture, export and import,
        /// macros, positions and data bindings. Several members act on the object passed in rather
        /// than on the provider's gauge.
        /// </summary>
        private class BaseGaugeCoreService : IBaseGaugeCoreService
        {
            private readonly BaseGauge m_gauge;

            public BaseGaugeCoreService( BaseGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IBaseGaugeCoreService Members

            /// <summary>
            /// The context object is cast to IHitTestTarget, so any other type throws
            /// InvalidCastException; the text's macros are resolved against it.
            /// </summary>
            string IBaseGaugeCoreService.EvaluateMacros( string text, object contextObject )
            {
                MacroProcessor processor = new MacroProcessor( text, ( IHitTestTarget )contextObject );
                return processor.Replace( );
            }

            bool IBaseGaugeCoreService.AcceptNeedle
            {
                // Exact type comparison: only a RadialGauge itself accepts needles, not a class
                // derived from it.
                get { return m_gauge.GetType( ) == typeof( RadialGauge ); }
            }

            void IBaseGaugeCoreService.CopySpacer( string spacerLocation )
            {
                // Always throws, as the message states; callers in Windows Forms must not invoke
                // it.
                throw new System.NotImplementedException( "The spacer is only available with WebForms." );
            }

            Color IBaseGaugeCoreService.BackColor
            {
                get { return m_gauge.BackColor; }
            }

            Color IBaseGaugeCoreService.InsideBorderColor
            {
                get { return m_gauge.GetBorder().InsideColor; }
            }

            Color IBaseGaugeCoreService.AlternateInsideBorderColor
            {
                get { return m_gauge.GetBorder().AlternateInsideColor; }
            }

            bool IBaseGaugeCoreService.IsBorderVisible
            {
                get { return m_gauge.GetBorder().Visible; }
            }

            /// <summary>
            /// Taken from the design-time annotation location of the border's library metadata;
            /// GaugeTitleService.GetDefaultTitleLocation returns the same value.
            /// </summary>
            PointF IBaseGaugeCoreService.DefaultAnnotationLocation
            {
                get
                {
                    DravoTec.WinForms.Gauge.Customization.IMetaDataBorder metaData = m_gauge.GetBorder().GetLibraryItem();
                    return metaData.DefaultDesignTimeAnnotationLocation;
                }
            }

            /// <summary>
            /// Uses obj.GetType(), so a null argument throws NullReferenceException instead of
            /// returning false.
            /// </summary>
            bool IBaseGaugeCoreService.IsBorder( object obj )
            {
                return typeof( Border ).IsAssignableFrom( obj.GetType() );
            }

            System.Globalization.CultureInfo IBaseGaugeCoreService.Culture
            {
                get { return m_gauge.Culture; }
            }

            void IBaseGaugeCoreService.ExportToPng( System.IO.Stream stream, Size size )
            {
                m_gauge.Export( System.Drawing.Imaging.ImageFormat.Png, stream, size );
            }

            Size IBaseGaugeCoreService.Size
            {
                // Size actually used by the rendering context, which can differ from the control's
                // requested size.
                get{ return m_gauge.RenderingSystem.RenderingContext.ActualSize; }
            }

            string IBaseGaugeCoreService.BaseGaugeRootNamespace
            {
                get { return typeof( BaseGauge ).Namespace; }
            }

            bool IBaseGaugeCoreService.HasPosition(object obj)
            {
                return obj is IHasPosition;
            }

            bool IBaseGaugeCoreService.HasCustomPosition(object obj)
            {
                if (!(obj is IHasPosition))
                {
                    throw new ArgumentException("The obj needs to have a position.");
                }

                IHasPosition hasPosition = (IHasPosition)obj;
                
                return hasPosition.Position == Position.Custom;
            }

            bool IBaseGaugeCoreService.IsChildOfInnerGauge(object obj)
            {
                if (!(obj is BaseGauge))
                {
                    throw new ArgumentException("obj is not a gauge.");
                }

                BaseGauge gauge = (BaseGauge)obj;
                return gauge.RelatedInnerGauge != null;
            }

            /// <summary>
            /// True for BaseGauge and its subclasses. The designer class is looked up by
            /// assembly-qualified name at run time.
            /// </summary>
            bool IBaseGaugeCoreService.IsTypeBaseGauge(Type type)
            {
                if (typeof(BaseGauge).IsAssignableFrom(type))
                {
                    return true;
                }

                string controlDesignerType = "System.Windows.Forms.Design.ControlDesigner, System.Design";
                if (Type.GetType(controlDesignerType).IsAssignableFrom(type))
                {
                    // This is a little hack. The type is a control designer, which is indirectly
                    // linked to the gauge.
                    return true;
                }

                return false;
            }

            IComponent IBaseGaugeCoreService.Component
            {
                get { return m_gauge; }
            }

            IComponent IBaseGaugeCoreService.RootComponent
            {
                // For an inner gauge the outer gauge is the root; a gauge with no outer gauge is
                // its own root.
                get { return m_gauge.OuterGauge != null ? m_gauge.OuterGauge : m_gauge; }
            }

            bool IBaseGaugeCoreService.IsWebForms
            {
                get { return false; }
            }

            bool IBaseGaugeCoreService.IsWinForms
            {
                get { return true; }
            }

            bool IBaseGaugeCoreService.IsReportingServices { get { return false; } }
            bool IBaseGaugeCoreService.IsDesignTime { get { return m_gauge.IsDesignMode; } }

            /// <summary>
            /// Null gives false, and subclasses of BaseColorable count.
            /// </summary>
            bool IBaseGaugeCoreService.IsBaseColorable(object obj)
            {
                if (obj == null)
                {
                    return false;
                }
                return typeof(BaseColorable).IsAssignableFrom(obj.GetType());
            }

            /// <summary>
            /// Writes the given gauge, not necessarily the provider's gauge, to the stream as an
            /// XML template; ImportTemplate reads the same format back into a gauge.
            /// </summary>
            void IBaseGaugeCoreService.ExportTemplate(object obj, System.IO.Stream stream)
            {
                if (obj == null)
                    throw new ArgumentNullException("obj");

                if (!(obj is BaseGauge))
                    throw new ArgumentException("Not a gauge.", "obj");

                BaseGauge gauge = (BaseGauge)obj;
                gauge.Export(FileFormat.XmlTemplate, stream);
            }

            void IBaseGaugeCoreService.ImportTemplate(object obj, System.IO.Stream stream)
            {
                if (obj == null)
                    throw new ArgumentNullException("obj");

                if (!(obj is BaseGauge))
                    throw new ArgumentException("Not a gauge.", "obj");

                BaseGauge gauge = (BaseGauge)obj;
                gauge.Import(FileFormat.XmlTemplate, stream);
            }

            /// <summary>
            /// Resolves the binding manager of the element's own gauge, so bindings are stored on
            /// the gauge the element belongs to, which may be an inner gauge rather than the
            /// provider's gauge.
            /// </summary>
            private static BindingManager GetBindingManager(object element)
            {
                if (!(element is IElement))
                {
                    throw new ArgumentException(
                        String.Format(
                        "The object is not of type \"{0}\".", typeof(IElement).Name), "element");
                }

                IElement e = (IElement)element;
                return e.RelatedGauge.BindingManager;
            }

            void IBaseGaugeCoreService.AddDataBinding(object element, string propertyName, object dataSource, string dataMember)
            {
                BindingManager manager = GetBindingManager(element);
                manager.AddDataBinding((IElement)element, propertyName, dataSource, dataMember);
            }

            void IBaseGaugeCoreService.AddBindingExpression(object element, string propertyName, string expression)
            {
                BindingManager manager = GetBindingManager(element);
                manager.AddDataBindingExpression((IElement)element, propertyName, expression);
            }

            /// <summary>
            /// Returns null when the property has no binding. A binding made with a data source and
            /// member may also report a null expression.
            /// </summary>
            string IBaseGaugeCoreService.GetDataBindingExpression(object element, string propertyName)
            {
                BindingManager manager = GetBindingManager(element);
                BindingState state = manager.GetDataBinding((IElement)element, propertyName);
                if (state == null)
                {
                    return null;
                }

                return state.Expression;
            }

            /// <summary>
            /// Both outputs are null when the property has no binding.
            /// </summary>
            void IBaseGaugeCoreService.GetDataBinding(object element, string propertyName, out object dataSource, out string dataMember)
            {
                BindingManager manager = GetBindingManager(element);
                BindingState state = manager.GetDataBinding((IElement)element, propertyName);
                if (state != null)
                {
                    dataSource = state.DataSource;
                    dataMember = state.DataMember;
                }
                else
                {
                    dataSource = null;
                    dataMember = null;
                }
            }

            /// <summary>
            /// Creates the requested gauge type through its public parameterless constructor; the
            /// new gauge isn't attached to anything here.
            /// </summary>
            object IBaseGaugeCoreService.CreateInnerGauge(System.Type innerGaugeType)
            {
                ConstructorInfo cInfo = innerGaugeType.GetConstructor(new Type[0]);
                return cInfo.Invoke(new Object[0]);
            }

            #endregion
        }

        /// <summary>
        /// The constructor takes Gauge; strip positions are addressed by scale index and strip
        /// index.
        /// </summary>
        private class GaugeStripService : IGaugeStripService
        {
            private readonly Gauge m_gauge;

            public GaugeStripService( Gauge gauge )
            {
                m_gauge = gauge;
            }

            #region IGaugeStripService Members

            int IGaugeStripService.GetStripCount( int scaleIndex )
            {
                return m_gauge.GetScale( scaleIndex ).GetStripes().Count;
            }

            /// <summary>
            /// The strip kind follows the gauge: radial strips for a RadialGauge, linear strips for
            /// any other gauge.
            /// </summary>
            int IGaugeStripService.AddNewStrip( int scaleIndex )
            {
                Strip newStrip;
                if ( m_gauge is RadialGauge ) {
                    newStrip = new RadialStrip( );
                } else {
                    newStrip = new LinearStrip( );
                }

                // The scale adjusts the new strip's range using the strips already present before
                // the strip is added. The returned index is the one given by the stripes
                // collection's Add.
                m_gauge.GetScale( scaleIndex ).AdjustNewRange( newStrip, m_gauge.GetScale( scaleIndex ).GetStripes( ) );
                return m_gauge.GetScale( scaleIndex ).GetStripes( ).Add( newStrip );
            }

            object IGaugeStripService.GetStrip( int scaleIndex, int stripIndex )
            {
                return m_gauge.GetScale( scaleIndex ).GetStrip( stripIndex );
            }

            /// <summary>
            /// Both indexes stay -1 when the strip belongs to no scale. Matching compares
            /// references, and the indexes come from IndexOf on the matched collections.
            /// </summary>
            void IGaugeStripService.GetStripIndex( object strip, out int scaleIndex, out int stripIndex )
            {
                scaleIndex = -1;
                stripIndex = -1;

                foreach ( Scale scale in m_gauge.GetScales() )
                {
                    foreach ( Strip str in scale.GetStripes() )
                    {
                        if ( str == strip )
                        {
                            scaleIndex = m_gauge.GetScales().IndexOf( scale );
                            stripIndex = scale.GetStripes().IndexOf( str );
                            return;
                        }
                    }
                }
            }

            float IGaugeStripService.GetStripThickness( int scaleIndex, int stripIndex )
            {
                return m_gauge.GetScale( scaleIndex ).GetStrip( stripIndex ).Thickness;
            }

            void IGaugeStripService.SetStripThickness( float thickness, int scaleIndex, int stripIndex )
            {
                m_gauge.GetScale( scaleIndex ).GetStrip( stripIndex ).Thickness = thickness;
            }

            /// <summary>
            /// A linear strip reports its Offset as its radius; any other strip is cast to
            /// RadialStrip, so a third strip type would throw InvalidCastException. SetStripRadius
            /// follows the same rule.
            /// </summary>
            float IGaugeStripService.GetStripRadius( int scaleIndex, int stripIndex )
            {
                Strip strip = m_gauge.GetScale( scaleIndex ).GetStrip( stripIndex );
                if ( strip is LinearStrip ) {
                    return ( ( LinearStrip )strip ).Offset;
                } 

                return ( ( RadialStrip )strip ).Radius;
            }
            
            void IGaugeStripService.SetStripRadius( float radius, int scaleIndex, int stripIndex )
            {
                Strip strip = m_gauge.GetScale( scaleIndex ).GetStrip( stripIndex );

                if ( strip is LinearStrip ) {
                    ( ( LinearStrip )strip ).Offset = radius;
                } else {
                    ( ( RadialStrip )strip ).Radius = radius;
                }
            }

            /// <summary>
            /// Throws for anything that isn't a Strip; the three fill-type queries below share this
            /// check.
            /// </summary>
            private bool IsFillType( object obj, StripFillType fillType )
            {
                if ( !( obj is Strip ) ) {
                    throw new ArgumentException( "The object needs to be a trip." );
                }

                Strip strip = ( Strip )obj;
                return strip.FillType == fillType;
            }

            bool IGaugeStripService.IsGradientStrip(object strip)
            {
                return IsFillType( strip, StripFillType.Gradient );
            }

            bool IGaugeStripService.IsSolidStrip(object strip)
            {
                return this.IsFillType( strip, StripFillType.Solid );
            }

            bool IGaugeStripService.IsPatternStrip(object strip)
            {
                return this.IsFillType(strip, StripFillType.Pattern);
            }

            #endregion
        }

        /// <summary>
        /// Same pattern as the strip service, applied to the sections collection of each scale.
        /// </summary>
        private class GaugeSectionService : IGaugeSectionService
        {
            private readonly Gauge m_gauge;

            public GaugeSectionService( Gauge gauge )
            {
                m_gauge = gauge;
            }

            #region IGaugeSectionService Members

            /// <summary>
            /// The new section's range is adjusted against the sections already present before it
            /// is added; the result is the index given by Add.
            /// </summary>
            int IGaugeSectionService.AddNewSection( int scaleIndex )
            {
                Section newSection = new Section();
                m_gauge.GetScale( scaleIndex ).AdjustNewRange( newSection, m_gauge.GetScale( scaleIndex ).Sections );
                return m_gauge.GetScale( scaleIndex ).Sections.Add( newSection );
            }

            /// <summary>
            /// Both indexes stay -1 when the section is on no scale.
            /// </summary>
            void IGaugeSectionService.GetSectionIndex( object section, out int scaleIndex, out int sectionIndex )
            {
                scaleIndex = -1;
                sectionIndex = -1;

                foreach ( Scale scale in m_gauge.GetScales() )
                {
                    foreach ( Section sec in scale.Sections )
                    {
                        if ( section == sec )
                        {
                            scaleIndex = m_gauge.GetScales().IndexOf( scale );
                            sectionIndex = scale.Sections.IndexOf( sec );
                            return;
                        }
                    }
                }
            }

            object IGaugeSectionService.GetSection( int scaleIndex, int sectionIndex )
            {
                return m_gauge.GetScale( scaleIndex ).Sections[ sectionIndex ];
            }

            #endregion
        }

        /// <summary>
        /// Titles belong to the gauge, not to a scale, so they are addressed by a single index.
        /// </summary>
        private class GaugeTitleService : IGaugeTitleService
        {
            private readonly BaseGauge m_gauge;

            public GaugeTitleService( BaseGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IGaugeTitleService Members

            int IGaugeTitleService.AddNewTitle()
            {
                Title newTitle = new Title();
                return m_gauge.Titles.Add( newTitle );
            }

            PointF IGaugeTitleService.GetDefaultTitleLocation()
            {
                DravoTec.WinForms.Gauge.Customization.IMetaDataBorder metaData = m_gauge.GetBorder().GetLibraryItem();
                return metaData.DefaultDesignTimeAnnotationLocation;
            }

            /// <summary>
            /// Switches the title to anchor-point layout and places it at the given point,
            /// overriding any previous layout target.
            /// </summary>
            void IGaugeTitleService.SetTitleLocation(PointF location, int titleIndex)
            {
                Title title = m_gauge.Titles[titleIndex];
                title.Layout.Target = LayoutTarget.AnchorPoint;
                title.Layout.AnchorPoint = location;
            }

            int IGaugeTitleService.GetTitleIndex( object title )
            {
                return m_gauge.Titles.IndexOf( (Title)title );
            }

            object IGaugeTitleService.GetTitle( int titleIndex )
            {
                return m_gauge.Titles[ titleIndex ];
            }

            #endregion
        }

        /// <summary>
        /// Ignores the gauge it receives; the constructor takes one only to fit CreateService's
        /// rule of an optional leading gauge parameter.
        /// </summary>
        private class GaugeToolboxService : IGaugeToolboxService
        {
            public GaugeToolboxService( BaseGauge gauge )
            {
            }

            #region IGaugeToolboxService Members

            System.Drawing.Image IGaugeToolboxService.GetImage( Type type )
            {
                return ToolboxProvider.Current[ type ];
            }

            Color IGaugeToolboxService.TransparentColor
            {
                get { return ToolboxProvider.TransparentColor; }
            }

            #endregion
        }

        /// <summary>
        /// Draws gauge images into designer previews and edits the gauge's image collection.
        /// </summary>
        private class ImageService : IImageService
        {
            private readonly BaseGauge m_gauge;

            public ImageService( BaseGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IImageService Members

            /// <summary>
            /// A null image is drawn with the empty-style placeholder, a bitmap image is stretched
            /// to the bounds, and any other image is treated as a VectorImage; another subclass
            /// would throw InvalidCastException.
            /// </summary>
            void IImageService.DrawImage( System.Drawing.Graphics g, Rectangle bounds, object obj )
            {
                if ( !( obj is BaseImage ) ) {
                    throw new ArgumentException( "The obj is not an image." );
                }

                IGraphicsEx graphics = new GraphicsEx( g );

                if ( ( ( BaseImage )obj ).IsNullImage )
                {
                    GaugeUtils.DrawNoneStyle( graphics, bounds, 2.0f );
                    return;
                }
                
                if ( obj is BitmapImage )
                {
                    BitmapImage image = ( BitmapImage )obj;
                    graphics.DrawImage( image.Image, bounds );
                    return;
                }

                // The vector image is drawn from its cached form, scaled so that the cached size
                // fills the bounds.
                VectorImage vectorImage = ( VectorImage )obj;
                DravoTec.WinForms.Gauge.Tree.CachedImage cachedImage = vectorImage.CachedImage;

                // The caller's transform is saved before translating and scaling and restored
                // after drawing, so the Graphics object is left as it was received.
                GraphicsState state = g.Save( );
                g.TranslateTransform( bounds.X, bounds.Y );
                g.ScaleTransform( bounds.Width / cachedImage.Size.Width,
                    bounds.Height / cachedImage.Size.Height );

                cachedImage.Draw( graphics, null );

                g.Restore( state );
            }

            /// <summary>
            /// Loads an image from the stream, as a bitmap or as vector data depending on
            /// bitmapRendering, and draws it centered in the client area. It is only scaled down,
            /// never up, and the aspect ratio is kept.
            /// </summary>
            void IImageService.DrawCenteredImageFromStream( System.Drawing.Graphics g,
                SizeF clientSize, System.IO.Stream stream, bool bitmapRendering )
            {
                Bitmap bitmap = null;
                VectorialEngine.VectorialImageState vectorialImageState = null;

                try
                {
                    SizeF imageSize;

                    if ( bitmapRendering )
                    {
                        bitmap = new Bitmap( stream );
                        // An image with zero size is rejected; the scale calculation below divides
                        // by the image's width and height.
                        if (bitmap.Size == Size.Empty)
                            throw new ArgumentException("Empty bitmap");
                        imageSize = bitmap.Size;
                    }
                    else
                    {
                        vectorialImageState = new VectorialEngine.VectorialImageState();
                        // Disposing the StreamReader also closes the caller's stream, so the
                        // stream can't be reused after a vector load.
                        using (System.IO.StreamReader sr = new System.IO.StreamReader(stream))
                        {
                            vectorialImageState.Load(sr);
                            imageSize = vectorialImageState.Size;
                        }
                    }

                    GraphicsState state = g.Save();

                    // Scale stays 1 when the image fits. Example: a 400x100 image in a 200x100
                    // client gives scaleX 0.5 and scaleY 1.0, so the scale is 0.5 and the image is
                    // drawn 200x50.
                    float scale = 1.0f;
                    if (imageSize.Width > clientSize.Width || imageSize.Height > clientSize.Height)
                    {
                        float scaleX = clientSize.Width / imageSize.Width;
                        float scaleY = clientSize.Height / imageSize.Height;
                        scale = Math.Min(scaleX, scaleY);
                    }

                    // The transform order is: move the origin to the client center, scale, then
                    // shift back by half the image size, so the image's center lands on the
                    // client's center at any scale.
                    g.TranslateTransform(clientSize.Width / 2.0f, clientSize.Height / 2.0f);
                    g.ScaleTransform(scale, scale);
                    g.TranslateTransform(-imageSize.Width / 2.0f, -imageSize.Height / 2.0f);

                    if (bitmap != null)
                    {
                        g.DrawImage(bitmap, new RectangleF(PointF.Empty, bitmap.Size));
                    }
                    else
                    {
                        using (VectorialEngine.VectorialImage vectorialImage = vectorialImageState.Create(false))
                        {
                            IGraphicsEx graphics = new GraphicsEx(g);
                            vectorialImage.Draw(graphics, null);
                        }
                    }

                    g.Restore(state);
                }
                finally
                {
                    // The bitmap or the vector state is disposed here even when loading or drawing
                    // throws.
                    if (bitmap != null)
                    {
                        bitmap.Dispose();
                    }

                    if (vectorialImageState != null)
                    {
                        vectorialImageState.Dispose();
                    }
                }
            }

            /// <summary>
            /// Sets the anchor point and switches the image to anchor-point layout, as
            /// SetTitleLocation does for titles.
            /// </summary>
            void IImageService.SetImageLocation( PointF location, object obj)
            {
                if ( !( obj is BaseImage ) ) {
                    throw new ArgumentException( "The obj is not an image." );
                }

                BaseImage img = ( BaseImage )obj;
                img.Layout.AnchorPoint = location;
                img.Layout.Target = LayoutTarget.AnchorPoint;
            }

            object IImageService.GetImage( int imageIndex )
            {
                return m_gauge.Images[ imageIndex ];
            }

            int IImageService.GetImageIndex( object image )
            {
                return m_gauge.Images.IndexOf( ( BaseImage )image );
            }

            /// <summary>
            /// Throws for anything that isn't a BaseImage; IsCustomSize and IsStretch share this
            /// check.
            /// </summary>
            private bool IsSizeMode( object obj, ImageSizeMode mode )
            {
                if ( !( obj is BaseImage ) ) {
                    throw new ArgumentException( "The object is not an image." );
                }

                BaseImage img = ( BaseImage )obj;
                return img.SizeMode == mode;
            }

            bool IImageService.IsCustomSize(object obj)
            {
                return this.IsSizeMode( obj, ImageSizeMode.Custom );
            }

            bool IImageService.IsStretch(object obj)
            {
                return this.IsSizeMode( obj, ImageSizeMode.Stretch );
            }

            #endregion
        }

        /// <summary>
        /// The gauge is stored but not used; the only query inspects the layout object passed in.
        /// </summary>
        private class LayoutService : ILayoutService
        {
            private readonly BaseGauge m_gauge;

            public LayoutService( BaseGauge gauge ) 
            {
                m_gauge = gauge;
            }

            #region ILayoutService Members

            bool ILayoutService.HasAnchoredPoint(object obj)
            {
                if (!(obj is LayoutAttributes))
                {
                    throw new ArgumentException("The obj is not a layout.");
                }

                LayoutAttributes layout = (LayoutAttributes)obj;
                return layout.Target == LayoutTarget.AnchorPoint;
            }

            #endregion
        }

        /// <summary>
        /// Works only on the fonts passed in and keeps no gauge, so CreateService builds it through
        /// its parameterless constructor.
        /// </summary>
        public class GaugeFontService : IGaugeFontService
        {
            public GaugeFontService() { }
            #region IGaugeFontService Members

            /// <summary>
            /// fontSize must be a GaugeFontSize. fixedFontSize is unboxed as float, so a boxed
            /// double or int throws InvalidCastException.
            /// </summary>
            object IGaugeFontService.CreateFont( string fontFamily, object fontSize, object fixedFontSize, FontStyle style ) {
                if ( !( fontSize is GaugeFontSize ) )
                    throw new ArgumentException( "The size is not a gauge font size." );

                return new GaugeFont( fontFamily, ( GaugeFontSize )fontSize,(float) fixedFontSize, style );
            }

            /// <summary>
            /// Zero and negative sizes are rejected before the font is built.
            /// </summary>
            object IGaugeFontService.CreateFixedSizeFont( string fontFamily, float fixedFontSize, FontStyle style )
            {
                if ( fixedFontSize <= 0.0f )
                    throw new ArgumentException( "Fixed font size cannot be less then or equal to zero." );

                return new GaugeFont( fontFamily, fixedFontSize, style );
            }

            object IGaugeFontService.DefaultFontSize {
                get { return GaugeFont.DefaultFont.Size; }
            }

            object IGaugeFontService.DefaultFixedFontSize
            {
                get { return GaugeFont.DefaultFont.FixedSize; }
            }

            FontStyle IGaugeFontService.DefaultFontStyle {
                get { return GaugeFont.DefaultFont.FontStyle; }
            }

            System.Drawing.FontFamily IGaugeFontService.DefaultFontFamily {
                get { return GaugeFont.DefaultFont.FontFamily; }
            }

            System.Drawing.FontFamily IGaugeFontService.GetFamily( object obj ) {
                if ( !( obj is GaugeFont ) )
                    throw new ArgumentException( "The obj is not a gauge font." );

                GaugeFont font = ( GaugeFont )obj;
                return font.FontFamily;
            }

            object IGaugeFontService.GetSize( object obj ) {
                if ( !( obj is GaugeFont ) )
                    throw new ArgumentException( "The obj is not a gauge font." );

                GaugeFont font = ( GaugeFont )obj;
                return font.Size;
            }

            System.Drawing.FontStyle IGaugeFontService.GetStyle( object obj ) {
                if ( !( obj is GaugeFont ) )
                    throw new ArgumentException( "The obj is not a gauge font." );

                GaugeFont font = ( GaugeFont )obj;
                return font.FontStyle;
            }

            #endregion
        }

        /// <summary>
        /// Stateless; the only query checks whether a ValueFormat uses the custom format type.
        /// </summary>
        private class GaugeValueFormatService : IGaugeValueFormatService
        {
            public GaugeValueFormatService() { }
            #region IGaugeValueFormatService Members

            bool IGaugeValueFormatService.IsCustomValueFormat( object obj )
            {
                if ( !( obj is ValueFormat ) )
                    throw new ArgumentException( "The obj is not a value format." );

                ValueFormat format = ( ValueFormat )obj;
                return format.FormatType == ValueFormatType.Custom;
            }

            #endregion
        }

        /// <summary>
        /// The constructor takes LinearGauge, so CreateService offers this service only for linear
        /// gauges.
        /// </summary>
        private class GaugeFillerService : IGaugeFillerService
        {
            private readonly LinearGauge m_gauge;

            public GaugeFillerService( LinearGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IGaugeFillerService Members

            bool IGaugeFillerService.IsFiller( object obj )
            {
                return obj is Filler;
            }

            /// <summary>
            /// Unlike IsFiller, which answers false for other objects, this throws for anything
            /// that isn't a Filler.
            /// </summary>
            bool IGaugeFillerService.IsCustomOriginFiller( object obj )
            {
                if ( !( obj is Filler ) )
                    throw new ArgumentException( "The obj is not a filler." );

                Filler filler = ( Filler )obj;
                return filler.Origin == FillerOrigin.CustomOrigin;
            }

            #endregion
        }

        /// <summary>
        /// The constructor takes DigitalPanel, so CreateService offers this service only when the
        /// gauge is a digital panel.
        /// </summary>
        private class DigitalGaugeCoreService : IDigitalGaugeCoreService
        {
            private readonly DigitalPanel m_gauge;

            public DigitalGaugeCoreService( DigitalPanel gauge )
            {
                m_gauge = gauge;
            }

            #region IDigitalGaugeCoreService Members

            object IDigitalGaugeCoreService.Value
            {
                get { return m_gauge.Value; }
            }

            string IDigitalGaugeCoreService.FormattedValue
            {
                get { return m_gauge.FormatValue( m_gauge.Value, 0 ); }
            }

            #endregion
        }

        /// <summary>
        /// Created only through GetParametrizedService with "Border". Options are named by the
        /// strings "Glare" and "InsideEffects", and any other name throws ArgumentException.
        /// </summary>
        private class BorderRenderingOptionService : IRenderingOptionService
        {
            private readonly BaseGauge m_gauge;

            public BorderRenderingOptionService( BaseGauge gauge )
            {
                m_gauge = gauge;
            }

            #region IRenderingOptionService Members

            /// <summary>
            /// Reports whether the named option is currently on for the gauge's border.
            /// </summary>
            bool IRenderingOptionService.IsOptionInitiallyRendered(string option)
            {
                switch (option)
                {
                    case "Glare":
                        return m_gauge.GetBorder().Glare;
                    case "InsideEffects":
                        return m_gauge.GetBorder().InsideEffects;
                }
                throw new ArgumentException("Invalid Option");
            }

            void IRenderingOptionService.SetOption(string option, bool value)
            {
                switch (option)
                {
                    case "Glare":
                        {
                            m_gauge.GetBorder().Glare = value;
                            return;
                        }
                    case "InsideEffects":
                        {
                            m_gauge.GetBorder().InsideEffects = value;
                            return;
                        }
                }
                throw new ArgumentException("Invalid Option");
            }

            /// <summary>
            /// Only hiding has an effect: passing visible as true changes nothing, and an unknown
            /// option still throws.
            /// </summary>
            void IRenderingOptionService.MakeRenderingOptionVisible(object obj, string option, bool visible)
            {
                if (!(obj is DravoTec.WinForms.Gauge.VectorialEngine.IMaskable))
                {
                    throw new ArgumentException("obj is not maskable.");
                }

                DravoTec.WinForms.Gauge.VectorialEngine.IMaskable maskable = (DravoTec.WinForms.Gauge.VectorialEngine.IMaskable)obj;

                switch(option)
                {
                    case "Glare":
                        {
                            // Glare is hidden through the XOR visibility call, while inside
                            // effects use the exact visibility call on the inside-border mask.
                            if (!visible)
                            {
                                maskable.SetXOrVisibility(DravoTec.WinForms.Gauge.VectorialEngine.MaskTypes.Glare, false);
                            }
                            break;
                        }
                    case "InsideEffects":
                        {
                            if (!visible)
                            {
                                maskable.SetExactVisibility(DravoTec.WinForms.Gauge.VectorialEngine.MaskTypes.InsideBorder, false);
                            }
                            break;
                        }
                    default :
                        throw new ArgumentException("Invalid Option");
                }
            }

            /// <summary>
            /// Maps the set of enabled options to a context name. Example: an empty collection
            /// gives "SimpleBorder" and { "Glare" } gives "BorderWithGlare". A non-empty collection
            /// holding neither known option throws InvalidOperationException.
            /// </summary>
            string IRenderingOptionService.GetStylePerformanceContextFromRenderingOptions(StringCollection options)
            {
                if (options.Count == 0)
                {
                    return "SimpleBorder";
                }

                if (options.Contains("Glare") && options.Contains("InsideEffects"))
                {
                    return "BorderWithGlareAndInsideEffects";
                }

                if (options.Contains("Glare"))
                {
                    return "BorderWithGlare";
                }

                if (options.Contains("InsideEffects"))
                {
                    return "BorderWithInsideEffects";
                }

                throw new InvalidOperationException("Error when generating StylePerformanceContextType");
            }

            #endregion
        }

        /// <summary>
        /// Exchanges a scale's custom labels with the designer as a plain Hashtable keyed by value.
        /// </summary>
        private class CustomLabelsService : ICustomLabelsService
        {
            private readonly Gauge m_gauge;

            public CustomLabelsService( Gauge gauge )
            {
                m_gauge = gauge;
            }

            #region ICustomLabelsService Members

            /// <summary>
            /// Returns a copy, so editing the returned table doesn't change the scale until
            /// SetCustomLabels is called with it.
            /// </summary>
            System.Collections.Hashtable ICustomLabelsService.GetCustomLabels( int scaleIndex )
            {
                CustomLabelHash scaleHash = m_gauge.GetScale( scaleIndex ).CustomLabels;
                Hashtable hash = new Hashtable( );

                foreach ( double key in scaleHash )
                {
                    hash[ key ] = scaleHash[ key ];
                }

                return hash;
            }

            /// <summary>
            /// Replaces all labels on the scale with the table's entries. Keys must be boxed
            /// doubles and values strings, otherwise the cast throws.
            /// </summary>
            void ICustomLabelsService.SetCustomLabels( Hashtable hash, int scaleIndex )
            {
                CustomLabelHash scaleHash = m_gauge.GetScale( scaleIndex ).CustomLabels;
                // The existing labels are cleared before copying, so a cast failure partway
                // through leaves the scale with only the entries copied so far.
                scaleHash.Clear( );
                foreach ( DictionaryEntry entry in hash )
                {
                    scaleHash[ ( double )entry.Key ] = ( string )entry.Value;
                }
            }

            #endregion
        }
    }
}
