/*
 * Caches gauge resources in one process-wide instance: style metadata, color palettes, digital
 * mappings and vectorial image states, each built on first request and reused afterwards. Every
 * Get method follows the same path. It looks the item up in its table; on a miss it builds the
 * item from a resource loader or a built-in factory, or asks subscribers through a resolve event.
 * It throws if nothing came back, inserts the item under the shared lock only if no other thread
 * did so first, and raises the load event outside the lock. Handlers live in a synchronized list
 * keyed by static objects, and Clear, Dispose and the image load and unload methods change the
 * tables under the same lock.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;

using DravoTec.WinForms.Gauge.Customization.Loading;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Customization
{
    /// <summary>
    /// Defines a resource library with the support for caching the
    /// digital mappings, the palettes, the meta data and images.
    /// </summary>
    public sealed class ResourceLibrary : IResourceLibrary, IDisposable
    {
        #region Static Constructor

        /// <summary>
        /// Creates the lock before the single instance because the private constructor reads
        /// SyncRoot, which returns s_lock, to build its event list. With these two lines swapped,
        /// the event list would be handed null instead of the shared lock.
        /// </summary>
        static ResourceLibrary()
        {
            s_lock = new object();
            s_current = new ResourceLibrary();
        }

        #endregion

        #region Public Static Properties

        /// <summary>
        /// Retrieves the only instance of the resource library.
        /// </summary>
        public static ResourceLibrary Current
        {
            // Returns the instance built by the static constructor; nothing else in this class
            // assigns s_current, so every caller shares the same caches, lock and handlers.
            get
            {
                return s_current;
            }
        }

        #endregion

        #region Internal Properties

        /// <summary>
        /// Gets the event handlers currently registered on the resource library.
        /// </summary>
        internal SyncEventHandlerList Events
        {
            // Handlers are stored under the static key objects below rather than in delegate
            // fields. The Get methods read them with Events[key] and cast to the matching delegate
            // type, so the key and the delegate type used when adding and when reading must agree.
            get
            {
                return m_events;
            }
        }

        #endregion

        #region Serializable Events

        /// <summary>
        /// One identity object per event; only reference identity matters, so each key must stay a
        /// distinct instance. They are internal, so other code in the assembly can read handlers
        /// from Events with the same keys.
        /// </summary>
        internal static readonly object
            s_paletteResolveKey = new object(),
            s_paletteLoadKey = new object(),
            s_digitalMappingResolveKey = new object(),
            s_digitalMappingLoadKey = new object(),
            s_vectorialImageResolveKey = new object(),
            s_vectorialImageLoadKey = new object(),
            s_builtInMetaDataResolveKey = new object(),
            s_customMetaDataResolveKey = new object(),
            s_metaDataLoadKey = new object(),
            s_clearCompleteKey = new object();

        /// <summary>
        /// Occurs when a palette of colors is resolved.
        /// </summary>
        public event PaletteResolveHandler PaletteResolve
        {
            // Every accessor in this region forwards to m_events under its own key. Resolve events
            // are raised only on a cache miss, so a handler added after an item was cached is not
            // consulted for that item until Clear empties the tables.
            add
            {
                m_events.AddHandler(s_paletteResolveKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_paletteResolveKey, value);
            }
        }

        /// <summary>
        /// Occurs when a palette is loaded into the resource library.
        /// </summary>
        public event PaletteLoadHandler PaletteLoad
        {
            add
            {
                m_events.AddHandler(s_paletteLoadKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_paletteLoadKey, value);
            }
        }

        /// <summary>
        /// Occurs when the digital mapping is resolved.
        /// </summary>
        public event DigitalMappingResolveHandler DigitalMappingResolve
        {
            add
            {
                m_events.AddHandler(s_digitalMappingResolveKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_digitalMappingResolveKey, value);
            }
        }

        /// <summary>
        /// Occurs when a digital mapping is completly loaded.
        /// </summary>
        public event EventHandler DigitalMappingLoad
        {
            add
            {
                m_events.AddHandler(s_digitalMappingLoadKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_digitalMappingLoadKey, value);
            }
        }

        /// <summary>
        /// Occurs when a vectorial image is resolved into the resource library.
        /// </summary>
        public event VectorialImageResolveHandler VectorialImageResolve
        {
            add
            {
                m_events.AddHandler(s_vectorialImageResolveKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_vectorialImageResolveKey, value);
            }
        }

        /// <summary>
        /// Occurs when a vectorial image is loaded into the resource library.
        /// </summary>
        public event VectorialImageLoadHandler VectorialImageLoad
        {
            add
            {
                m_events.AddHandler(s_vectorialImageLoadKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_vectorialImageLoadKey, value);
            }
        }

        /// <summary>
        /// Occurs when a built-in style is resolved into the resource library.
        /// </summary>
        public event BuiltInMetaDataResolveHandler BuiltInMetaDataResolve
        {
            add
            {
                m_events.AddHandler(s_builtInMetaDataResolveKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_builtInMetaDataResolveKey, value);
            }
        }

        /// <summary>
        /// Occurs when a custom style is resolved into the resource library.
        /// </summary>
        public event CustomMetaDataResolveHandler CustomMetaDataResolve
        {
            add
            {
                m_events.AddHandler(s_customMetaDataResolveKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_customMetaDataResolveKey, value);
            }
        }

        /// <summary>
        /// Occurs when a custom style or built-in is loaded.
        /// </summary>
        public event MetaDataLoadHandler MetaDataLoad
        {
            add
            {
                m_events.AddHandler(s_metaDataLoadKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_metaDataLoadKey, value);
            }
        }

        /// <summary>
        /// Occurs when the cache of the resource library has been cleared.
        /// </summary>
        public event EventHandler ClearComplete
        {
            add
            {
                m_events.AddHandler(s_clearCompleteKey, value);
            }
            remove
            {
                m_events.RemoveHandler(s_clearCompleteKey, value);
            }
        }

        #endregion        

        #region Public Methods

        /// <summary>
        /// Both tables start empty; every item is built lazily by the Get methods on first request.
        /// </summary>
        private ResourceLibrary()
        {
            m_resourceHash = new ResourceHash();
            m_metadataHash = new MetaDataHash();
            m_events = new SyncEventHandlerList(SyncRoot);
        }
        
        /// <summary>
        /// Gets the object used to synchronize access to the resource library.
        /// </summary>
        public object SyncRoot
        {
            // The shared static lock guards insertions into and removals from both tables and is
            // handed to the event list. The Get methods read the tables before taking it and
            // recheck inside it.
            get
            {
                return s_lock;
            }
        }

        /// <summary>
        /// Resolves a custom meta-data to be customized.
        /// </summary>
        /// <param name="style"></param>
        internal void ResolveCustomStyle(IStyle style)
        {
            // Routes the style to the palette or metadata path purely for their side effects: the
            // returned value is discarded, leaving the cached entry and any load event. No factory
            // is passed, so the metadata can only come from CustomMetaDataResolve handlers, with
            // StyleTargetTypes.NotSpecified as the calling target.
            if (style is Palette)
            {
                GetPalette((Palette) style);
            }
            else
            {
                GetMetaData(style, null);
            }
        }

        /// <summary>
        /// Clears the resource library cache.
        /// </summary>
        public void Clear()
        {
            // Both tables are emptied under one lock, so no insertion can land between the two
            // clears. Every image state and metadata object in them is disposed, including objects
            // the Get methods already handed to callers; palettes and digital mappings are dropped
            // without disposal.
            lock (SyncRoot)
            {
                m_resourceHash.Clear();
                m_metadataHash.Clear();
            }

            // ClearComplete is raised after the lock is released, so handlers may call back into
            // the library. The next Get call for any item rebuilds it and raises its resolve and
            // load events again.
            EventHandler handler = Events[s_clearCompleteKey] as EventHandler;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Releases the resources held by the <see cref="ResourceLibrary"/> cache.
        /// </summary>
        public void Dispose()
        {
            // Disposes the cached image states and metadata objects under the same lock Clear
            // uses; Current still returns this instance afterwards.
            lock (SyncRoot)
            {
                m_resourceHash.Dispose();
                m_metadataHash.Dispose();
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Overload for styles whose metadata does not depend on the gauge kind; NotSpecified as
        /// calling target matches a cached entry of any target for the same style.
        /// </summary>
        private IMetaData GetMetaData(IStyle style, CustomMetaDataResolveHandler builtIn)
        {
            return GetMetaData(style, StyleTargetTypes.NotSpecified, builtIn);
        }
        
        /// <summary>
        /// Cache-first resolution shared by every Get wrapper below. builtIn is the static factory
        /// for the style's kind and runs only when style.BuiltIn is true. Otherwise the data must
        /// come from CustomMetaDataResolve handlers, which GetMetaDataType tells the expected
        /// metadata type. The result is checked for null, cloned when handlers saw it, inserted if
        /// its key is still free and announced through MetaDataLoad.
        /// </summary>
        private IMetaData GetMetaData(IStyle style, StyleTargetTypes callingTarget, CustomMetaDataResolveHandler builtIn)
        {
            // The lookup key pairs the style with callingTarget, and StyleKey.Equals decides how
            // targets match. Example: an entry stored with target NotSpecified satisfies a request
            // from VerticalGauge.
            IMetaData metaData = m_metadataHash.GetMetaData(style, callingTarget);
            if (metaData == null)
            {
                bool isBuiltInInvoked = false;
               
                if (style.BuiltIn)
                {
                    // The factory fills e1.MetaData. A factory that throws for an unknown native
                    // value aborts the whole call before anything is cached.
                    CustomMetaDataResolveEventArgs e1 = new CustomMetaDataResolveEventArgs(style, callingTarget, null);
                    builtIn(this, e1);
                    
                    metaData = e1.MetaData;
                    // BuiltInMetaDataResolve handlers receive the factory's object inside e2.
                    // metaData is not reread from e2, so handlers can only influence the result by
                    // changing that object.
                    if (Events[s_builtInMetaDataResolveKey] != null)
                    {
                        isBuiltInInvoked = true;
                        BuiltInMetaDataResolveHandler x = (BuiltInMetaDataResolveHandler)Events[s_builtInMetaDataResolveKey];
                        BuiltInMetaDataResolveEventArgs e2 = new BuiltInMetaDataResolveEventArgs(style, callingTarget, metaData);
                        x(this, e2);
                    }
                }
                else if (Events[s_customMetaDataResolveKey] != null)
                {
                    // Reached only for a style that is not built-in and only when at least one
                    // CustomMetaDataResolve handler exists. GetMetaDataType throws
                    // NotSupportedException for an unlisted style type before any handler runs.
                    isBuiltInInvoked = true;
                    CustomMetaDataResolveHandler x = (CustomMetaDataResolveHandler)Events[s_customMetaDataResolveKey];
                    Type type = GetMetaDataType(style);
                    CustomMetaDataResolveEventArgs e = new CustomMetaDataResolveEventArgs(style, callingTarget, type);
                    x(this, e);
                    metaData = e.MetaData;                    
                }

                // Null here means one of three things: a custom style with no handler, a handler
                // that left MetaData unset, or a factory that produced nothing.
                // CreateDefaultFiller does the last for a Repeater name whose native value has no
                // case.
                if (metaData == null)
                {
                    throw new InvalidOperationException(
                        string.Format(
                            "The meta-data related to style \"{0}\" and target \"{1}\" was not resolved.",
                            style, callingTarget)
                        );
                }

                // isBuiltInInvoked is true whenever any resolve handler ran, for built-in and
                // custom styles alike. A built-in style with no BuiltInMetaDataResolve handler is
                // cached without cloning.
                if (isBuiltInInvoked)
                {
                    //don't overwrite the built-in by modifying the data from the event
                    metaData = (IMetaData) metaData.Clone();
                }

                bool isFiringEvent = false;
                
                // The recheck uses metaData.Target, not callingTarget, because AddMetaData stores
                // entries under the target the metadata declares. Example: a LinearBorder12
                // request from a vertical gauge stores Target VerticalGauge. A later horizontal
                // request misses if that flag shares no bit with HorizontalGauge | DigitalPanel,
                // and it builds the horizontal variant.
                lock (SyncRoot)
                {
                    if (m_metadataHash.GetMetaData(style, metaData.Target) == null)
                    {
                        m_metadataHash.AddMetaData(style, metaData);
                        isFiringEvent = true;
                    }
                }

                // Only the thread that inserted raises MetaDataLoad, and it does so outside the
                // lock. A thread that lost the race returns its own freshly built object, which is
                // not the stored one and raises no load event.
                if (isFiringEvent)
                {
                    MetaDataLoadHandler handler = Events[s_metaDataLoadKey] as MetaDataLoadHandler;
                    if (handler != null)
                    {
                        handler(this, new MetaDataLoadEventArgs(style, metaData));
                    }
                }
            }

            return metaData;
        }

        /// <summary>
        /// Compares exact runtime types, so a subclass of one of these style classes is not matched
        /// and ends in NotSupportedException. Fillers report the interface IMetaDataFiller, while
        /// the other styles report concrete classes.
        /// </summary>
        private static Type GetMetaDataType(IStyle style)
        {
            if (style.GetType() == typeof(RadialBorderStyle))
            {
                return typeof(MetaDataRadialBorder);
            }
            else if (style.GetType() == typeof(RadialCapStyle))
            {
                return typeof(MetaDataRadialCap);
            }
            else if (style.GetType() == typeof(FillerStyle))
            {
                return typeof(IMetaDataFiller);
            }
            else if (style.GetType() == typeof(NeedleStyle))
            {
                return typeof(MetaDataNeedle);
            }
            else if (style.GetType() == typeof(DigitalCharacterStyle))
            {
                return typeof(MetaDataDigitalCharacter);
            }
            else if (style.GetType() == typeof(TickmarkStyle))
            {
                return typeof(MetaDataTickmark);
            }
            else if (style.GetType() == typeof(DecimalDotStyle))
            {
                return typeof(MetaDataDecimalDot);
            }
            else if (style.GetType() == typeof(MarkerStyle))
            {
                return typeof(MetaDataMarker);
            }
            else if (style.GetType() == typeof(LinearBorderStyle))
            {
                return typeof(MetaDataLinearBorder);
            }
            else if (style.GetType() == typeof(ThousandMarkerStyle))
            {
                return typeof(MetaDataThousandMarker);
            }
            throw new NotSupportedException(
                string.Format("There is no meta data associated to the following type of style \"{0}\".",
                style.GetType())
                );
        }

        /// <summary>
        /// Every Get wrapper below has this shape: it pairs the style kind with its default factory
        /// and casts the result. A custom handler that supplies metadata of another class makes the
        /// cast throw InvalidCastException.
        /// </summary>
        internal MetaDataRadialBorder GetRadialBorder(RadialBorderStyle style)
        {
            return (MetaDataRadialBorder) GetMetaData(style, CreateDefaultRadialBorder);
        }

        /// <summary>
        /// Builds the default radial border of a built-in style from its native value.
        /// AdjustPivotPoint runs before the per-style values are set. Every case assigns a
        /// MaxScaleRadius constant; the semi-circular cases, RectangularBorder01 and
        /// RectangularBorder04 also call AdjustSymetricalAllowableAngles with a span argument.
        /// </summary>
        private static void CreateDefaultRadialBorder(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataRadialBorder border = new MetaDataRadialBorder(style.Name);
            border.AdjustPivotPoint();

            switch ((RadialBorderStyle.NativeStyle)style.NativeStyleValue)
            {
                case RadialBorderStyle.NativeStyle.CircularBorder01:
                    border.MaxScaleRadius = 0.89f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder02:
                    border.MaxScaleRadius = 0.79f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder03:
                    border.MaxScaleRadius = 0.87f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder04:
                    border.MaxScaleRadius = 0.82f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder05:
                    border.MaxScaleRadius = 0.84f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder06:
                    border.MaxScaleRadius = 0.85f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder07:
                    border.MaxScaleRadius = 0.96f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder08:
                    border.MaxScaleRadius = 0.98f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder09:
                    border.MaxScaleRadius = 0.83f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder10:
                    border.MaxScaleRadius = 0.92f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder11:
                    border.MaxScaleRadius = 0.77f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder12:
                    border.MaxScaleRadius = 0.84f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder13:
                    border.MaxScaleRadius = 0.82f;
                    break;
				case RadialBorderStyle.NativeStyle.CircularBorder14:
					border.MaxScaleRadius = 0.98f;
					break;
				case RadialBorderStyle.NativeStyle.CircularBorder15:
					border.MaxScaleRadius = 0.78f;
					break;
				case RadialBorderStyle.NativeStyle.CircularBorder16:
					border.MaxScaleRadius = 0.98f;
					break;
				case RadialBorderStyle.NativeStyle.CircularBorder17:
					border.MaxScaleRadius = 0.81f;
                    break;
                case RadialBorderStyle.NativeStyle.CircularBorder18:
                    border.MaxScaleRadius = 0.91f;
                    break;
				case RadialBorderStyle.NativeStyle.CircularBorder19:
					border.MaxScaleRadius = 0.79f;
					break;
				case RadialBorderStyle.NativeStyle.CircularBorder20:
					border.MaxScaleRadius = 0.94f;
					break;
				case RadialBorderStyle.NativeStyle.CircularBorder21:
					border.MaxScaleRadius = 0.94f;
					break;
				case RadialBorderStyle.NativeStyle.SemiCircularBorder01:
                    border.MaxScaleRadius = 0.89f;
                    border.AdjustSymetricalAllowableAngles(210);
                    break;
                case RadialBorderStyle.NativeStyle.SemiCircularBorder02:
                    border.MaxScaleRadius = 0.98f;
                    border.AdjustSymetricalAllowableAngles(210);
                    break;
                case RadialBorderStyle.NativeStyle.SemiCircularBorder03:
                    border.MaxScaleRadius = 0.87f;
                    border.AdjustSymetricalAllowableAngles(200);
                    break;
                case RadialBorderStyle.NativeStyle.SemiCircularBorder04:
                    border.MaxScaleRadius = 0.98f;
                    // The only case that assigns YCenter; it runs after AdjustPivotPoint has
                    // already been applied to this object.
                    border.YCenter = 122f;
                    border.AdjustSymetricalAllowableAngles(210);
                    break;
                case RadialBorderStyle.NativeStyle.SemiCircularBorder05:
                    border.MaxScaleRadius = 0.98f;
                    border.AdjustSymetricalAllowableAngles(170);
                    break;
                case RadialBorderStyle.NativeStyle.SemiCircularBorder06:
                    border.MaxScaleRadius = 0.87f;
                    border.AdjustSymetricalAllowableAngles(170);
                    break;
                case RadialBorderStyle.NativeStyle.SemiCircularBorder07:
                    border.MaxScaleRadius = 0.96f;
                    border.AdjustSymetricalAllowableAngles(170);
                    break;
                case RadialBorderStyle.NativeStyle.RectangularBorder01:
                    border.MaxScaleRadius = 0.99f;
                    border.AdjustSymetricalAllowableAngles(190);
                    break;
                case RadialBorderStyle.NativeStyle.RectangularBorder02:
                    border.MaxScaleRadius = 0.84f;
                    break;
                case RadialBorderStyle.NativeStyle.RectangularBorder03:
                    border.MaxScaleRadius = 0.98f;
                    break;
				case RadialBorderStyle.NativeStyle.RectangularBorder04:
					border.MaxScaleRadius = 0.88f;
					border.AdjustSymetricalAllowableAngles(170);
					break;
				// A native value without a case throws, so a new RadialBorderStyle native style
				// needs its own entry here before it can resolve.
				default:
                    throw new InvalidOperationException("MaxScaleRadius needs to be defined");
			}
			// Every radial border that gets past the switch receives the same design-time
			// annotation location.
			border.DefaultDesignTimeAnnotationLocation = new PointF(0, -0.75f);
			e.MetaData = border;
        }

        /// <summary>
        /// The rotation flag depends only on the style name: a name containing the text
        /// RotatingCap, in that case, gets RotateWithNeedle true, and any other name gets false.
        /// </summary>
        private static void CreateDefaultRadialCap(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataRadialCap cap = new MetaDataRadialCap(style.Name);
            if (style.Name.IndexOf("RotatingCap") >= 0)
            {
                cap.RotateWithNeedle = true;
            }
            else
            {
                cap.RotateWithNeedle = false;
            }
            e.MetaData = cap;
        }

        internal MetaDataRadialCap GetRadialCap(RadialCapStyle style)
        {
            return (MetaDataRadialCap) GetMetaData(style, CreateDefaultRadialCap);
        }

        internal IMetaDataFiller GetFiller(FillerStyle style)
        {
            return (IMetaDataFiller) GetMetaData(style, CreateDefaultFiller);
        }

        /// <summary>
        /// Names starting with Repeater become MetaDataRepeater objects. Every other filler becomes
        /// a MetaDataFiller built from up to three image names, formed by adding -1, -2 and -3 to
        /// the style name.
        /// </summary>
        private static void CreateDefaultFiller(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            IMetaDataFiller fillerInfos = null;
            FillerStyle.NativeStyle native = (FillerStyle.NativeStyle) style.NativeStyleValue;

            // Repeaters
            if (style.Name.StartsWith("Repeater"))
            {
                string resourceName;

                // Repeater09 and Repeater10 reuse the images of Repeater01 and Repeater02; every
                // other repeater uses its own style name as resource name.
                switch (native)
                {
                    case FillerStyle.NativeStyle.Repeater09:
                        resourceName = "Repeater01";
                        break;
                    case FillerStyle.NativeStyle.Repeater10:
                        resourceName = "Repeater02";
                        break;
                    default:
                        resourceName = style.Name;
                        break;
                }

                MetaDataRepeater repeater = null;

                // Orientation and gap by native value: 01 and 02 are vertical with gap 0.1, 03 and
                // 04 horizontal with 0.8, 05 to 08 horizontal with the constructor's gap, and 09
                // and 10 horizontal with 0.01. Any other value leaves repeater null.
                switch (native)
                {
                    case FillerStyle.NativeStyle.Repeater01:
                    case FillerStyle.NativeStyle.Repeater02:
                        repeater = new MetaDataRepeater(resourceName, Orientation.Vertical);
                        repeater.GapInPercentOfWidth = 0.1f;
                        break;
                    case FillerStyle.NativeStyle.Repeater03:
                    case FillerStyle.NativeStyle.Repeater04:
                        repeater = new MetaDataRepeater(resourceName, Orientation.Horizontal);
                        repeater.GapInPercentOfWidth = 0.8f;
                        break;
                    case FillerStyle.NativeStyle.Repeater05:
                    case FillerStyle.NativeStyle.Repeater06:
                    case FillerStyle.NativeStyle.Repeater07:
                    case FillerStyle.NativeStyle.Repeater08:
                        repeater = new MetaDataRepeater(resourceName, Orientation.Horizontal);
                        break;
                    case FillerStyle.NativeStyle.Repeater09:
                    case FillerStyle.NativeStyle.Repeater10:
                        repeater = new MetaDataRepeater(resourceName, Orientation.Horizontal);
                        repeater.GapInPercentOfWidth = 0.01f;
                        break;
                }
                fillerInfos = repeater;
            }
            else
            {
                // Example: a filler named Filler07 uses the images Filler07-1, Filler07-2 and
                // Filler07-3.
                string innerName = style.Name + "-1";
                string underlyingName = style.Name + "-2";
                string outerName = style.Name + "-3";

                // Filler01 and Filler07 to Filler12 use all three parts without projection, and
                // Filler06 uses only the underlying part. All remaining fillers drop the inner
                // part and draw their left side by projecting the right one.
                switch (native)
                {
                    case FillerStyle.NativeStyle.Filler01:
                    case FillerStyle.NativeStyle.Filler07:
                    case FillerStyle.NativeStyle.Filler08:
                    case FillerStyle.NativeStyle.Filler09:
                    case FillerStyle.NativeStyle.Filler10:
                    case FillerStyle.NativeStyle.Filler11:
                    case FillerStyle.NativeStyle.Filler12:
                        fillerInfos = new MetaDataFiller(
                                            innerName, 
                                            underlyingName, 
                                            outerName, 
                                            SymmetricProjectionUsage.None
                                            );
                        break;
                    case FillerStyle.NativeStyle.Filler06:
                        fillerInfos = new MetaDataFiller(
                                            null, 
                                            underlyingName, 
                                            null, 
                                            SymmetricProjectionUsage.None
                                            );
                        break;
                    default:
                        fillerInfos = new MetaDataFiller(
                                            null, 
                                            underlyingName, 
                                            outerName, 
                                            SymmetricProjectionUsage.UseRightToRenderLeft
                                            );
                        break;
                }           


                // The cast holds because every branch of the previous switch creates a
                // MetaDataFiller.
                MetaDataFiller cFiller = (MetaDataFiller) fillerInfos;

                // Filler07 to Filler12 get a Left.Ratio of 1.293, 1.665 or 2.5, in pairs, plus
                // IncludeRight coverage; other fillers keep the constructor's values.
                switch (native)
                {                    
                    case FillerStyle.NativeStyle.Filler07:
                    case FillerStyle.NativeStyle.Filler08:
                        cFiller.Left.Ratio = 1.293f;
                        cFiller.Coverage = FillerCoverage.IncludeRight;
                        break;
                    case FillerStyle.NativeStyle.Filler09:
                    case FillerStyle.NativeStyle.Filler10:
                        cFiller.Left.Ratio = 1.665f;
                        cFiller.Coverage = FillerCoverage.IncludeRight;
                        break;
                    case FillerStyle.NativeStyle.Filler11:
                    case FillerStyle.NativeStyle.Filler12:
                        cFiller.Left.Ratio = 2.5f;
                        cFiller.Coverage = FillerCoverage.IncludeRight;
                        break;
                    default:
                        break;
                }
            }

            e.MetaData = fillerInfos;
        }

        internal MetaDataMarker GetMarker(MarkerStyle style)
        {
            return (MetaDataMarker) GetMetaData(style, CreateDefaultMarker);
        }
        
        /// <summary>
        /// Marker metadata is built from the style name alone, with no per-style settings.
        /// </summary>
        private static void CreateDefaultMarker(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataMarker marker = new MetaDataMarker(style.Name);
            e.MetaData = marker;
        }

        internal MetaDataNeedle GetNeedle(NeedleStyle style)
        {
            return (MetaDataNeedle) GetMetaData(style, CreateDefaultNeedle);
        }
        
        /// <summary>
        /// Sets YCenter per native needle, then adds the default hit zones once YCenter is in
        /// place. An unknown native value throws ArgumentException before any hit zone is added.
        /// </summary>
        private static void CreateDefaultNeedle(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataNeedle needle = new MetaDataNeedle(style.Name);

            switch ((NeedleStyle.NativeStyle)style.NativeStyleValue)
            {
                case NeedleStyle.NativeStyle.Needle01:
                    needle.YCenter = 280f;
                    break;
                case NeedleStyle.NativeStyle.Needle02:
                    needle.YCenter = 226f;
                    break;
                case NeedleStyle.NativeStyle.Needle03:
                    needle.YCenter = 275f;
                    break;
                case NeedleStyle.NativeStyle.Needle04:
                    needle.YCenter = 275f;
                    break;
                case NeedleStyle.NativeStyle.Needle05:
                    needle.YCenter = 235f;
                    break;
                case NeedleStyle.NativeStyle.Needle06:
                    needle.YCenter = 217f;
                    break;
                case NeedleStyle.NativeStyle.Needle07:
                    needle.YCenter = 265f;
                    break;
                case NeedleStyle.NativeStyle.Needle08:
                    needle.YCenter = 265f;
                    break;
                case NeedleStyle.NativeStyle.Needle09:
                    needle.YCenter = 265f;
                    break;
                case NeedleStyle.NativeStyle.Needle10:
                    needle.YCenter = 280f;
                    break;
                case NeedleStyle.NativeStyle.Needle11:
                    needle.YCenter = 280f;
                    break;
                case NeedleStyle.NativeStyle.Needle12:
                    needle.YCenter = 280f;
                    break;
                case NeedleStyle.NativeStyle.Needle13:
                    needle.YCenter = 280f;
                    break;
                case NeedleStyle.NativeStyle.Needle14:
                    needle.YCenter = 265f;
                    break;
                case NeedleStyle.NativeStyle.Needle15:
                    needle.YCenter = 226f;
                    break;
                case NeedleStyle.NativeStyle.Needle16:
                    needle.YCenter = 245f;
                    break;
				case NeedleStyle.NativeStyle.Needle17:
					needle.YCenter = 277f;
                    break;
				case NeedleStyle.NativeStyle.Needle18:
                    needle.YCenter = 232f;
                    break;
                case NeedleStyle.NativeStyle.Needle19:
                    needle.YCenter = 288f;
                    break;
				case NeedleStyle.NativeStyle.Needle20:
					needle.YCenter = 288f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle01:
					needle.YCenter = 74f;
                    break;
				case NeedleStyle.NativeStyle.ThickNeedle02:
					needle.YCenter = 73f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle03:
					needle.YCenter = 74f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle04:
					needle.YCenter = 63f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle05:
					needle.YCenter = 68f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle06:
					needle.YCenter = 68f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle07:
					needle.YCenter = 74f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle08:
					needle.YCenter = 74f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle09:
					needle.YCenter = 74f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle10:
					needle.YCenter = 74f;
					break;
                case NeedleStyle.NativeStyle.ThickNeedle11:
                    needle.YCenter = 93f;
					break;
				case NeedleStyle.NativeStyle.ThickNeedle12:
					needle.YCenter = 74f;
					break;
				default:
                    throw new ArgumentException("style");
            }

            needle.AddDefaultHitZones();
            e.MetaData = needle;
        }

        /// <summary>
        /// The only wrapper that forwards the calling target, because LinearBorder12 and
        /// LinearBorder18 produce different metadata for vertical and other gauges.
        /// </summary>
        internal MetaDataLinearBorder GetLinearBorder(LinearBorderStyle style, StyleTargetTypes callingTarget)
        {
            return (MetaDataLinearBorder) GetMetaData(style, callingTarget, CreateDefaultLinearBorder);
        }
        
        private static void CreateDefaultLinearBorder(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataLinearBorder lBorderInfo = null;

            LinearBorderStyle.NativeStyle native = (LinearBorderStyle.NativeStyle) style.NativeStyleValue;
            
            string nativeName = string.Empty;
            StyleTargetTypes target = StyleTargetTypes.NotSpecified;
            // For these two styles the calling target picks a V or H name suffix and the stored
            // Target. Any target other than VerticalGauge, NotSpecified included, takes the H
            // branch. Every other style keeps an empty suffix and Target NotSpecified, so one
            // cached entry serves every gauge kind.
            if (native == LinearBorderStyle.NativeStyle.LinearBorder12 ||
                native == LinearBorderStyle.NativeStyle.LinearBorder18
                )
            {
                if (e.CallingTarget == StyleTargetTypes.VerticalGauge)
                {
                    nativeName = "V";
                    target = StyleTargetTypes.VerticalGauge;
                }
                else
                {
                    nativeName = "H";
                    target = StyleTargetTypes.HorizontalGauge | StyleTargetTypes.DigitalPanel;
                }
            }

            // Example: LinearBorder12 requested by a vertical gauge yields LinearBorder12V-1,
            // LinearBorder12V-2 and LinearBorder12V-3. Other styles use just their name plus the
            // suffix.
            string fullName = string.Format("{0}{1}", style.Name, nativeName);
            string innerName = fullName + "-1";
            string underlyingName = fullName + "-2";
            string outerName = fullName + "-3";

            // LinearBorder02 and LinearBorder10 have no outer part and draw their right side by
            // projecting the left one; the rest use all three parts.
            switch (native)
            {                                                
                case LinearBorderStyle.NativeStyle.LinearBorder02:                    
                case LinearBorderStyle.NativeStyle.LinearBorder10:
                    lBorderInfo = new MetaDataLinearBorder(
                                                innerName, 
                                                underlyingName, 
                                                null, 
                                                SymmetricProjectionUsage.UseLeftToRenderRight
                                                );
                    break;
                default:
                    lBorderInfo = new MetaDataLinearBorder(
                                                innerName, 
                                                underlyingName, 
                                                outerName, 
                                                SymmetricProjectionUsage.None
                                                );
                    break;
            }
            
            // Target must be set before the metadata is returned, since GetMetaData caches it and
            // rechecks the table under this value.
            lBorderInfo.Target = target;

            // Each native style gets a UserClippingEdge size; the thermometer styles also set
            // Left.Ratio and MaxRatioBetweenThicknessAndLength. Unlisted values throw with the
            // style name in the message.
            switch (native)
            {
                case LinearBorderStyle.NativeStyle.LinearBorder01:
                    lBorderInfo.UserClippingEdge = new SizeF(0.12f, 0.1f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder02:
                    lBorderInfo.UserClippingEdge = new SizeF(0.3f, 0.08f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder03:
                    lBorderInfo.UserClippingEdge = new SizeF(0.4f, 0.12f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder04:
                case LinearBorderStyle.NativeStyle.LinearBorder05:
                    lBorderInfo.UserClippingEdge = new SizeF(0.06f, 0.03f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder06:
                    lBorderInfo.UserClippingEdge = new SizeF(0.3f, 0.06f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder07:
                    lBorderInfo.UserClippingEdge = new SizeF(0.3f, 0.06f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder08:
                    lBorderInfo.UserClippingEdge = new SizeF(0.3f, 0.04f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder09:
                    lBorderInfo.UserClippingEdge = new SizeF(0.4f, 0.05f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder10:
                    lBorderInfo.UserClippingEdge = new SizeF(0.15f, 0.25f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder11:
                    lBorderInfo.UserClippingEdge = new SizeF(0.4f, 0.05f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder12:
                    lBorderInfo.UserClippingEdge = new SizeF(0.08f, 0.05f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder13:
                    lBorderInfo.UserClippingEdge = new SizeF(0.12f, 0.06f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder14:
                case LinearBorderStyle.NativeStyle.LinearBorder15:
                    lBorderInfo.UserClippingEdge = new SizeF(0.01f, 0.01f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder16:
                    lBorderInfo.UserClippingEdge = new SizeF(0.06f, 0.02f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder17:
                    lBorderInfo.UserClippingEdge = new SizeF(0.01f, 0.01f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder18:
                    lBorderInfo.UserClippingEdge = new SizeF(0.03f, 0.02f);
                    break;
                case LinearBorderStyle.NativeStyle.LinearBorder19:
                case LinearBorderStyle.NativeStyle.LinearBorder20:
                    lBorderInfo.UserClippingEdge = new SizeF(0.03f, 0.02f);
                    break;
                case LinearBorderStyle.NativeStyle.Thermometer01:
                    lBorderInfo.Left.Ratio = 1.2887f;
                    lBorderInfo.MaxRatioBetweenThicknessAndLength = 0.3f;
                    lBorderInfo.UserClippingEdge = new SizeF(0.4f, 0.05f);
                    break;
                case LinearBorderStyle.NativeStyle.Thermometer02:
                    lBorderInfo.Left.Ratio = 1.6736f;
                    lBorderInfo.MaxRatioBetweenThicknessAndLength = 0.3f;
                    lBorderInfo.UserClippingEdge = new SizeF(0.3f, 0.05f);
                    break;
                case LinearBorderStyle.NativeStyle.Thermometer03:
                    lBorderInfo.Left.Ratio = 2.53f;
                    lBorderInfo.MaxRatioBetweenThicknessAndLength = 0.3f;
                    lBorderInfo.UserClippingEdge = new SizeF(0.3f, 0.1f);
                    break;
                default:
                    throw new InvalidOperationException(
                        "The metaData has not been defined for the style. Style: " + style.Name
                        );
            }

            // Every linear border that gets past the switch receives the same design-time
            // annotation location.
            lBorderInfo.DefaultDesignTimeAnnotationLocation = new PointF(0.1f, 0.1f);
            e.MetaData = lBorderInfo;
        }

        internal MetaDataTickmark GetTickmark(TickmarkStyle style)
        {
            return (MetaDataTickmark) GetMetaData(style, CreateDefaultTickmark);
        }
        
        /// <summary>
        /// The metadata name is the style name with every underscore replaced by a hyphen. Example:
        /// a style named Tick_A maps to Tick-A.
        /// </summary>
        private static void CreateDefaultTickmark(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataTickmark tickmark = new MetaDataTickmark(style.Name.Replace("_", "-"));
            e.MetaData = tickmark;
        }

        internal MetaDataDigitalCharacter GetDigitalCharacter(DigitalCharacterStyle style)
        {
            return (MetaDataDigitalCharacter) GetMetaData(style, CreateDefaultDigitalCharacter);
        }
       
        /// <summary>
        /// Names containing Segment become segment characters: seven-segment when the name starts
        /// with SevenSegments, fourteen-segment otherwise. All other names become LED characters.
        /// </summary>
        private static void CreateDefaultDigitalCharacter(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataDigitalCharacter dcharacter = null;
            
            DigitalCharacterStyle.NativeStyle native = (DigitalCharacterStyle.NativeStyle) style.NativeStyleValue;
            if (style.Name.IndexOf("Segment") >= 0)
            {
                MetaDataSegmentCharacter digitalCharacter = 
                    new MetaDataSegmentCharacter(
                            style.Name, 
                            style.Name.StartsWith("SevenSegments") ? 
                                            DigitalMappingType.SevenSegments :
                                            DigitalMappingType.FourteenSegments
                            );
                dcharacter = digitalCharacter;

                bool isItalic = false, isSquare = false;

                // Each segment style is classed as italic and/or square; a segment native value
                // missing from these cases throws.
                switch (native)
                {
                    case DigitalCharacterStyle.NativeStyle.SevenSegments01:
                    case DigitalCharacterStyle.NativeStyle.SevenSegments02:
                    case DigitalCharacterStyle.NativeStyle.SevenSegments06:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments01:
                        isItalic = false; isSquare = false;
                        break;
                    case DigitalCharacterStyle.NativeStyle.SevenSegments04:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments03:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments05:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments07:
                        isItalic = false; isSquare = true;
                        break;
                    case DigitalCharacterStyle.NativeStyle.SevenSegments03:
                    case DigitalCharacterStyle.NativeStyle.SevenSegments07:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments02:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments04:
                        isItalic = true; isSquare = false;
                        break;
                    case DigitalCharacterStyle.NativeStyle.SevenSegments05:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments06:
                    case DigitalCharacterStyle.NativeStyle.FourteenSegments08:
                        isItalic = true; isSquare = true;
                        break;
                    default:
                        throw new InvalidOperationException("Need to define if the style is square and/or italic.");
                }

                // Italic characters get the italic thousands marker, and the italic and square
                // flags together pick one of four decimal dots. Example: SevenSegments05 is italic
                // and square, so it gets ThousandMarkerStyle.Italic and
                // DecimalDotStyle.SquareItalic.
                digitalCharacter.ThousandMarker = isItalic ? 
                                                      ThousandMarkerStyle.Italic :
                                                      ThousandMarkerStyle.Normal;

                if (! isItalic && !isSquare)
                {
                    digitalCharacter.DecimalDot = DecimalDotStyle.Circle;
                }
                else if (! isItalic && isSquare)
                {
                    digitalCharacter.DecimalDot = DecimalDotStyle.Square;
                }
                else if( isItalic && !isSquare)
                {
                    digitalCharacter.DecimalDot = DecimalDotStyle.CircleItalic;
                }
                else
                {
                    digitalCharacter.DecimalDot = DecimalDotStyle.SquareItalic;
                }
            }
            else
            {
                dcharacter = new MetaDataLedCharacter(style.Name);
                // Led02 to Led05 get a Volume of 0.07; other LED styles keep the constructor's
                // value.
                switch (native)
                {
                    case DigitalCharacterStyle.NativeStyle.Led02:
                    case DigitalCharacterStyle.NativeStyle.Led03:
                    case DigitalCharacterStyle.NativeStyle.Led04:
                    case DigitalCharacterStyle.NativeStyle.Led05:
                        ((MetaDataLedCharacter) dcharacter).Volume = 0.07f;
                        break;
                }                
            }

            e.MetaData = dcharacter;
        }

        internal MetaDataThousandMarker GetThousandMarker(ThousandMarkerStyle style)
        {
            return (MetaDataThousandMarker) GetMetaData(style, CreateDefaultThousandMarker);
        }
        
        /// <summary>
        /// Maps the two native thousands marker styles to fixed image names; any other value
        /// throws.
        /// </summary>
        private static void CreateDefaultThousandMarker(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataThousandMarker thousandMarker = null;
            switch ((ThousandMarkerStyle.NativeStyle)style.NativeStyleValue)
            {
                case ThousandMarkerStyle.NativeStyle.Italic:
                    thousandMarker = new MetaDataThousandMarker("ThousandMarkerItalic");
                    break;
                case ThousandMarkerStyle.NativeStyle.Normal:
                    thousandMarker = new MetaDataThousandMarker("ThousandMarkerNormal");
                    break;                
                default:
                    throw new InvalidOperationException("ThousandMarker not defined.");
            }
            e.MetaData = thousandMarker;
        }

        internal MetaDataDecimalDot GetDecimalDot(DecimalDotStyle style)
        {
            return (MetaDataDecimalDot) GetMetaData(style, CreateDefaultDecimalDot);
        }
        
        /// <summary>
        /// The circle and square dots reuse the Led03 and Led02 images, while the two italic dots
        /// have images of their own.
        /// </summary>
        private static void CreateDefaultDecimalDot(object sender, CustomMetaDataResolveEventArgs e)
        {
            IStyle style = e.Style;
            MetaDataDecimalDot decimalDot = null;
            switch ((DecimalDotStyle.NativeStyle) style.NativeStyleValue)
            {
                case DecimalDotStyle.NativeStyle.Circle:
                    decimalDot = new MetaDataDecimalDot("Led03");
                    break;
                case DecimalDotStyle.NativeStyle.Square:
                    decimalDot = new MetaDataDecimalDot("Led02");
                    break;
                case DecimalDotStyle.NativeStyle.CircleItalic:
                    decimalDot = new MetaDataDecimalDot("DecimalDotCircleItalic");
                    break;
                case DecimalDotStyle.NativeStyle.SquareItalic:
                    decimalDot = new MetaDataDecimalDot("DecimalDotSquareItalic");
                    break;
                default:
                    throw new InvalidOperationException("DecimalDot not defined.");
            }
            e.MetaData = decimalDot;
        }
        
        /// <summary>
        /// Same cache-first pattern as GetMetaData, but keyed by the Palette alone. Built-in
        /// palettes load from resources and never raise PaletteResolve; custom palettes can only
        /// come from PaletteResolve handlers.
        /// </summary>
        internal PaletteProvider GetPalette(Palette type)
        {
            PaletteProvider provider = m_resourceHash.GetPaletteFromHash(type);

            if (provider == null)
            {
                if (type.BuiltIn)
                {
                    // Example: a built-in palette named Blue loads its colors from Blue.gpal and
                    // its mappings from Blue_Mapping.gpal.
                    PaletteColorLoader loader1 = new PaletteColorLoader();
                    PaletteColorCollection colors =
                        (PaletteColorCollection)loader1.Load(
                            new ResourceLocalizable(string.Format("{0}.gpal", type.Name), ResourceType.PaletteColor)
                            );

                    PaletteMappingLoader loader2 = new PaletteMappingLoader();
                    PaletteMappingCollection mappings =
                        (PaletteMappingCollection)loader2.Load(
                            new ResourceLocalizable(
                                string.Format("{0}_Mapping.gpal", type.Name),
                                ResourceType.PaletteMapping)
                            );

                    provider = new PaletteProvider(colors, mappings);
                }
                else if (Events[s_paletteResolveKey] != null)
                {
                    // Handlers must set both PaletteColors and PaletteMappings. If either stays
                    // null, no provider is built and the call throws below.
                    PaletteResolveEventArgs args = new PaletteResolveEventArgs(type);
                    PaletteResolveHandler h = (PaletteResolveHandler) Events[s_paletteResolveKey];
                    
                    h(this, args);
                    if (args.PaletteColors != null && args.PaletteMappings != null)
                    {
                        provider = new PaletteProvider(args.PaletteColors, args.PaletteMappings);
                    }
                }

                if (provider == null)
                {
                    throw new InvalidOperationException(
                        string.Format("The palette \"{0}\" was not resolved.", type));
                }

                bool isFiring = false;

                // Recheck under the lock: only the first inserting thread raises PaletteLoad, and
                // a thread that lost the race returns its own provider rather than the cached one.
                lock (SyncRoot)
                {
                    if (m_resourceHash.GetPaletteFromHash(type) == null)
                    {
                        m_resourceHash.AddPalette(type, provider);
                        isFiring = true;
                    }
                }

                if (isFiring)
                {
                    PaletteLoadHandler handler = Events[s_paletteLoadKey] as PaletteLoadHandler;
                    if (handler != null)
                    {
                        handler(this, new PaletteLoadEventArgs(type));
                    }
                }
            }

            return provider;
        }

        /// <summary>
        /// Every mapping starts from the resource named after the enum member. Resolve handlers can
        /// only adjust the loaded mapping; they cannot supply one of their own.
        /// </summary>
        internal DigitalMapping GetDigitalMapping(DigitalMappingType type)
        {
            DigitalMapping mapping = m_resourceHash.GetDigitalMappingFromHash(type);

            if (mapping == null)
            {
                DigitaMappingLoader loader = new DigitaMappingLoader();
                // Example: DigitalMappingType.SevenSegments loads SevenSegments.digitalmapping.
                mapping = (DigitalMapping) loader.Load(
                    new ResourceLocalizable(
                        string.Format("{0}.digitalmapping", Enum.GetName(type.GetType(), type)), 
                        ResourceType.DigitalMapping
                        ));

                // When handlers exist they receive the loaded mapping, and the object cached and
                // returned is mapping.Clone() taken after they return, not the instance passed in
                // args. Without handlers, the loaded object itself is cached.
                if (Events[s_digitalMappingResolveKey] != null)
                {
                    DigitalMappingResolveEventArgs args = new DigitalMappingResolveEventArgs(mapping, type);
                    DigitalMappingResolveHandler h = (DigitalMappingResolveHandler) Events[s_digitalMappingResolveKey];

                    h(this, args);
                    mapping = (DigitalMapping) mapping.Clone();
                }

                // Insert-if-absent under the lock. DigitalMappingLoad carries empty arguments, so
                // its handlers cannot tell which mapping type was loaded.
                bool isFiring = false;
                lock (SyncRoot)
                {
                    if (m_resourceHash.GetDigitalMappingFromHash(type) == null)
                    {
                        m_resourceHash.AddDigitalMapping(type, mapping);
                        isFiring = true;
                    }
                }

                if (isFiring)
                {
                    EventHandler handler = Events[s_digitalMappingLoadKey] as EventHandler;
                    if (handler != null)
                    {
                        handler(this, EventArgs.Empty);
                    }
                }
            }

            return mapping;
        }

        /// <summary>
        /// Disposes and removes the cached state under the lock; an unknown name does nothing. The
        /// next GetImageState for that name loads it again from resources.
        /// </summary>
        internal void UnloadImage(string imageName)
        {
            lock (SyncRoot)
            {
                if (IsImageLoaded(imageName))
                {
                    m_resourceHash.RemoveImage(imageName);
                }
            }
        }

        /// <summary>
        /// Replaces any cached image of that name with one parsed from content, entirely under the
        /// lock. No resolve or load event is raised here.
        /// </summary>
        internal void LoadImage(string imageName, byte[] content)
        {
            lock (SyncRoot)
            {
                // The old state is disposed before parsing starts, so if Load throws, the name is
                // left with no cached image.
                if (IsImageLoaded(imageName))
                {
                    m_resourceHash.RemoveImage(imageName);
                }

                VectorialImageState state = new VectorialImageState();
                // content must not be null for MemoryStream. StreamReader decodes the bytes as
                // UTF-8 unless a byte order mark selects another encoding.
                using (MemoryStream stream = new MemoryStream(content))
                using (StreamReader reader = new StreamReader(stream))
                {
                    state.Load(reader);
                }

                m_resourceHash.AddImage(imageName, state);
            }
        }

        /// <summary>
        /// Reads the table without taking the lock; LoadImage and UnloadImage call it while already
        /// holding the lock.
        /// </summary>
        internal bool IsImageLoaded(string imageName)
        {
            return m_resourceHash.GetImageFromHash(imageName) != null;
        }

        /// <summary>
        /// Cache-first lookup: on a miss the resource loader runs first, VectorialImageResolve
        /// handlers are asked only if it returned null, and the call throws if neither produced a
        /// state.
        /// </summary>
        internal VectorialImageState GetImageState(string imageName)
        {
            VectorialImageState state = m_resourceHash.GetImageFromHash(imageName);

            if (state == null)
            {
                VectorialImageLoader loader = new VectorialImageLoader();
                state = (VectorialImageState) loader.Load(new ResourceLocalizable(imageName, ResourceType.Svg), true);

                // Handlers receive the name and the same loader instance, and their result is read
                // back from args.ImageState.
                if (state == null && Events[s_vectorialImageResolveKey] != null)
                {
                    VectorialImageResolveEventArgs args = new VectorialImageResolveEventArgs(imageName, loader);
                    VectorialImageResolveHandler h = (VectorialImageResolveHandler) Events[s_vectorialImageResolveKey];

                    h(this, args);
                    state = args.ImageState;
                }

                if (state == null)
                {
                    throw new InvalidOperationException(
                        string.Format("The vectorial image \"{0}\" could not be loaded.", imageName)
                        );
                }
                
                // Same insert-if-absent step as the other Get methods. A thread that lost the race
                // returns a state that is not in the table, so Clear will not dispose it.
                bool isFiring = false;
                lock (SyncRoot)
                {
                    if (m_resourceHash.GetImageFromHash(imageName) == null)
                    {
                        m_resourceHash.AddImage(imageName, state);
                        isFiring = true;
                    }
                }

                if (isFiring)
                {
                    VectorialImageLoadHandler handler = Events[s_vectorialImageLoadKey] as VectorialImageLoadHandler;
                    if (handler != null)
                    {
                        handler(this, new VectorialImageLoadEventArgs(imageName));
                    }
                }
            }

            return state;
        }

        #endregion

        #region Private Fields

        /// <summary>
        /// Assigned only in the static constructor and read through Current.
        /// </summary>
        private static ResourceLibrary s_current;
        /// <summary>
        /// The lock object returned by SyncRoot and shared with the event list.
        /// </summary>
        private static object s_lock;
        /// <summary>
        /// Holds palettes, digital mappings and image states.
        /// </summary>
        private readonly ResourceHash m_resourceHash;
        /// <summary>
        /// Holds metadata keyed by style and target.
        /// </summary>
        private readonly MetaDataHash m_metadataHash;
        /// <summary>
        /// Resolve, load and clear handlers, keyed by the static key objects.
        /// </summary>
        private readonly SyncEventHandlerList m_events;

        #endregion

        #region Private Nested Class

        /// <summary>
        /// Three Hashtables keyed by DigitalMappingType, Palette and image name. The Add methods
        /// overwrite an existing key without disposing the old value, so ResourceLibrary checks for
        /// a missing entry or removes the old one before each call.
        /// </summary>
        private sealed class ResourceHash : IDisposable
        {
            public ResourceHash()
            {
                m_mappings = new Hashtable();
                m_palettes = new Hashtable();
                m_imageStates = new Hashtable();
            }

            public void Dispose()
            {
                Clear();
            }

            /// <summary>
            /// Only image states are disposed; palette providers and mappings are simply dropped
            /// from their tables.
            /// </summary>
            public void Clear()
            {
                foreach (DictionaryEntry entry in m_imageStates)
                {
                    VectorialImageState state = (VectorialImageState) entry.Value;
                    state.Dispose();
                }
                m_imageStates.Clear();
                m_palettes.Clear();
                m_mappings.Clear();
            }

            public void AddPalette(Palette palette, PaletteProvider provider)
            {
                // Palette lookups depend on the Palette type's own Equals and GetHashCode for
                // finding the key.
                m_palettes[palette] = provider;
            }

            public PaletteProvider GetPaletteFromHash(Palette palette)
            {
                return (PaletteProvider) m_palettes[palette];
            }

            public void AddImage(string name, VectorialImageState image)
            {
                m_imageStates[name] = image;
            }

            public void RemoveImage(string name)
            {
                // The as-cast yields null for a missing name, so removing an unknown image does
                // nothing.
                VectorialImageState state = m_imageStates[name] as VectorialImageState;

                if (state != null)
                {
                    state.Dispose();
                    m_imageStates.Remove(name);
                }
            }

            public VectorialImageState GetImageFromHash(string name)
            {
                return (VectorialImageState) m_imageStates[name];
            }

            public void AddDigitalMapping(DigitalMappingType type, DigitalMapping mapping)
            {
                m_mappings[type] = mapping;
            }

            public DigitalMapping GetDigitalMappingFromHash(DigitalMappingType type)
            {
                return (DigitalMapping)m_mappings[type];
            }

            private readonly Hashtable m_mappings;
            private readonly Hashtable m_palettes;
            private readonly Hashtable m_imageStates;
        }

        /// <summary>
        /// Maps StyleKey to IMetaData. Dispose disposes every stored object but leaves the entries
        /// in place; Clear calls Dispose first and then empties the table.
        /// </summary>
        private sealed class MetaDataHash : IDisposable
        {
            public MetaDataHash()
            {
                m_metaData = new Hashtable();
            }

            public void Dispose()
            {
                foreach (DictionaryEntry entry in m_metaData)
                {
                    IMetaData metaData = (IMetaData) entry.Value;
                    metaData.Dispose();
                }    
            }

            public void Clear()
            {
                Dispose();
                m_metaData.Clear();
            }

            public void AddMetaData(IStyle style, IMetaData metaData)
            {
                // The key uses the metadata's own Target, so a lookup finds the entry only if its
                // target matches that one under StyleKey.Equals.
                MetaDataHash.StyleKey key = new MetaDataHash.StyleKey(style, metaData.Target);
                m_metaData[key] = metaData;
            }
            
            public IMetaData GetMetaData(IStyle style, StyleTargetTypes target)
            {
                MetaDataHash.StyleKey key = new MetaDataHash.StyleKey(style, target);
                // The as-cast returns null on a miss, which GetMetaData treats as not cached.
                return m_metaData[key] as IMetaData;
            }

            private readonly Hashtable m_metaData;
                        
            /// <summary>
            /// Pairs a style with a target set, and its equality treats targets loosely.
            /// </summary>
            private sealed class StyleKey
            {
                public StyleKey(IStyle style, StyleTargetTypes target)
                {
                    m_style = style;
                    m_target = target;
                }
                
                // Equality methods

                public override int GetHashCode()
                {
                    // The hash uses only the style name and runtime type, not the target, so keys
                    // that differ only in target share a hash and Equals decides between them.
                    // Equal styles must therefore have equal names and types, or the Hashtable
                    // cannot find the key. The multiplication wraps silently on overflow.
                    return Style.Name.GetHashCode() * 10 + Style.GetType().GetHashCode();
                }

                public override bool Equals(object obj)
                {
                    if (obj == null)
                    {
                        return false;
                    }
                    if (!(obj is MetaDataHash.StyleKey))
                    {
                        return false;
                    }
                    StyleKey key = (StyleKey) obj;
                    // Styles must be equal first. Targets then match when they are identical, when
                    // either is NotSpecified, or when their flags share a bit. Example: a stored
                    // HorizontalGauge | DigitalPanel entry matches a request for DigitalPanel.
                    if (Style.Equals(key.Style))
                    {
                        if (key.Target == Target)
                        {
                            return true;
                        }

                        if (key.Target == StyleTargetTypes.NotSpecified || 
                            Target == StyleTargetTypes.NotSpecified)
                        {
                            return true;
                        }

                        if ((key.Target & Target) != 0)
                        {
                            return true;
                        }
                    }

                    return false;
                }

                // Debug methods

                public override string ToString()
                {
                    return string.Format("Style: {0} (Target: {1})", Style, Target);
                }

                #region Properties

                public IStyle Style
                {
                    get
                    {
                        return m_style;
                    }
                }

                public StyleTargetTypes Target
                {
                    get
                    {
                        return m_target;
                    }
                }

                #endregion

                private readonly IStyle m_style;
                private readonly StyleTargetTypes m_target;
            }
        }
        #endregion
    }
}
