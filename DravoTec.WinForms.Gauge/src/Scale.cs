using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// The base of <see cref="LinearScale"/> and <see cref="RadialScale"/>. A scale maps values
	/// between Min and Max to coordinates, draws its bar, tickmarks and labels, and holds the
	/// indicators, sections and strips placed on it.
	/// </summary>
	/// <remarks>
	/// On each update the scale collects the tickmark dents of itself and of its visible sections;
	/// after its subtree was updated it measures its labels and lets the derived scale fit them,
	/// asking for further passes until a pass can be final.
	/// </remarks>
	public abstract class Scale : BaseSection, IBaseGaugeElement, IMainObject, IHasTickness, IPropertyManagerContainer
	{
		#region Constants

		/// <summary>
		/// Label fitting stops at this pass, whatever is still moving.
		/// </summary>
		private const int c_maxPostUpdatePasses = 10;

		private const bool c_defaultMain = false;

		#endregion

		#region Fields

		private BaseGauge m_gauge;
		private Border m_frame;
		private bool m_main;
		private float m_thickness;
		private readonly IndicatorCollection m_indicators;
		private readonly SectionCollection m_sections;
		private CustomLabelHash m_customLabels;
		private ScaleBar m_bar;
		private readonly GraphicalLayerRootNode m_scaleLayer;
		private readonly GraphicalLayerChildNode m_baseLayer;
		private IAutoStepConfiguration m_autoStepConfiguration;
		private TickmarkDentSet m_tickmarkDentSet;
		private bool m_isRepeatedPass;

		private static class PropertyIndex
		{
			public const int Main = 0;
			public const int Thickness = 1;
			public const int Bar = 2;
			public const int Sections = 3;
			public const int Indicators = 4;
			public const int CustomLabels = 5;
		}

		private static readonly string[] PropertyNames = new string[]
		{
			"Main",
			"Thickness",
			"Bar",
			"Sections",
			"Indicators",
			"CustomLabels"
		};

		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] {
			PropertyIndex.Bar,
			PropertyIndex.Sections,
			PropertyIndex.Indicators,
			PropertyIndex.CustomLabels
		});

		#endregion

		#region Construction

		internal Scale(double min, double max)
			: base(min, max, Color.Empty)
		{
			m_main = c_defaultMain;
			m_thickness = DefaultThickness;
			m_bar = new ScaleBar(this);
			m_customLabels = new CustomLabelHash(this);
			m_sections = new SectionCollection(this);
			m_indicators = new IndicatorCollection(this);

			// Sections lie over the scale bar and its tickmarks, and the indicators over all of
			// them.
			RootNode.Items.Add(m_sections.CollectionNode);
			RootNode.Items.Add(m_indicators.CollectionNode);

			// The scale layer draws the base layer (the strips, added by the derived scales),
			// then the bar and the sections; tickmarks, indicators and the cap have layers of
			// their own.
			m_scaleLayer = new GraphicalLayerRootNode(GaugeLayerType.ScaleTickmarkTitle);
			m_baseLayer = new GraphicalLayerChildNode();
			m_scaleLayer.Add(m_baseLayer, this);
			m_scaleLayer.Add(BarNode);
			m_scaleLayer.Add(m_sections.CollectionNode);

			RootNode.PostUpdate += rootNode_PostUpdate;
		}

		#endregion

		#region Gauge link

		BaseGauge IBaseGaugeElement.ParentGauge
		{
			get { return m_gauge; }
			set
			{
				if (m_frame != null)
					m_frame.StyleChanged -= frame_StyleChanged;
				m_frame = null;
				m_gauge = value;
				m_autoStepConfiguration = null;
				if (m_gauge != null)
				{
					m_frame = m_gauge.GetBorder();
					if (m_frame != null)
						m_frame.StyleChanged += frame_StyleChanged;
				}
				OnFrameChanged(this, EventArgs.Empty);
				InvalidateGauge();
			}
		}

		internal override BaseGauge RelatedGauge
		{
			get { return m_gauge; }
		}

		internal override Scale RelatedScale
		{
			get { return this; }
		}

		/// <summary>
		/// The scale is coloured through its bar.
		/// </summary>
		internal override IColorable Support
		{
			get { return Bar; }
		}

		internal override PaletteMappingTarget PaletteTarget
		{
			get { return PaletteMappingTarget.Scale; }
		}

		private void frame_StyleChanged(object sender, EventArgs e)
		{
			OnFrameChanged(sender, e);
		}

		/// <summary>
		/// Called when the frame (border) of the gauge changes or the scale moves to another
		/// gauge; scales whose geometry depends on the frame recompute it.
		/// </summary>
		protected virtual void OnFrameChanged(object sender, EventArgs e)
		{
		}

		#endregion

		#region Main

		/// <summary>
		/// Gets or sets whether this is the main scale of the gauge. Setting it takes the main
		/// status from the other scales of the gauge.
		/// </summary>
		[DefaultValue(c_defaultMain)]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Scale.Main")]
		public bool Main
		{
			get { return m_main; }
			set
			{
				m_main = Properties.Set(value, PropertyIndex.Main);
				UpdateMainStatus();
				InvalidateGauge();
			}
		}

		/// <summary>
		/// A main scale makes the other scales of its gauge not main.
		/// </summary>
		public void UpdateMainStatus()
		{
			if (!m_main)
				return;
			Gauge gauge = m_gauge as Gauge;
			if (gauge == null)
				return;
			foreach (Scale scale in gauge.GetScales())
			{
				if (scale != this && scale.m_main)
					scale.m_main = scale.Properties.Set(false, PropertyIndex.Main);
			}
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeMain() { return Properties.IsSet(PropertyIndex.Main); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetMain() { m_main = Properties.Reset(PropertyIndex.Main, c_defaultMain); InvalidateGauge(); }

		#endregion

		#region Elements

		/// <summary>
		/// Gets the indicators placed on the scale.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Scale.Indicators")]
		public IndicatorCollection Indicators
		{
			get { return m_indicators; }
		}

		/// <summary>
		/// Gets the sections of the scale.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Scale.Sections")]
		public SectionCollection Sections
		{
			get { return m_sections; }
		}

		/// <summary>
		/// Gets the scale bar.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Scale.Bar")]
		public ScaleBar Bar
		{
			get { return m_bar; }
		}

		/// <summary>
		/// Gets the labels that replace the formatted values of the tickmarks at given values.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Scale.CustomLabels")]
		public CustomLabelHash CustomLabels
		{
			get { return m_customLabels; }
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool ShouldSerializeIndicators()
		{
			return Indicators.Count != 0;
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool ShouldSerializeSections()
		{
			return Sections.Count != 0;
		}

		/// <summary>
		/// The strips of the scale; each kind of scale has its own strip collection.
		/// </summary>
		internal abstract StripCollection GetStripes();

		internal Strip GetStrip(int index)
		{
			return GetStripes().GetStrip(index);
		}

		/// <summary>
		/// Counts the indicators of the given type (subtypes included).
		/// </summary>
		internal int IndicatorCount(Type indicatorType)
		{
			int count = 0;
			foreach (Indicator indicator in m_indicators)
			{
				if (indicatorType.IsInstanceOfType(indicator))
					count++;
			}
			return count;
		}

		/// <summary>
		/// The position of the indicator among the indicators of its own type, or -1.
		/// </summary>
		internal int RelativeIndexOf(Indicator indicator)
		{
			int index = 0;
			foreach (Indicator item in m_indicators)
			{
				if (item == indicator)
					return index;
				if (item.GetType() == indicator.GetType())
					index++;
			}
			return -1;
		}

		/// <summary>
		/// Gives a range about to be added to a collection of ranges of this scale the widest part
		/// of the scale that no range of the collection covers; when the collection covers the
		/// whole scale, the range spans the whole scale.
		/// </summary>
		internal void AdjustNewRange(Range newRange, ICollection ranges)
		{
			ArrayList bounds = new ArrayList();
			foreach (object item in ranges)
			{
				IRange range = item as IRange;
				if (range == null || range == newRange)
					continue;
				double min = Math.Max(range.MinValue, MinValue);
				double max = Math.Min(range.MaxValue, MaxValue);
				if (min < max)
					bounds.Add(new Interval(min, max));
			}
			bounds.Sort(new IntervalMinComparer());

			double bestStart = MinValue, bestEnd = MaxValue, bestWidth = -1;
			double position = MinValue;
			foreach (Interval covered in bounds)
			{
				if (covered.MinValue - position > bestWidth)
				{
					bestStart = position;
					bestEnd = covered.MinValue;
					bestWidth = bestEnd - bestStart;
				}
				position = Math.Max(position, covered.MaxValue);
			}
			if (MaxValue - position > bestWidth)
			{
				bestStart = position;
				bestEnd = MaxValue;
				bestWidth = bestEnd - bestStart;
			}
			if (bestWidth <= 0)
			{
				bestStart = MinValue;
				bestEnd = MaxValue;
			}

			// A scale running from Max down to Min gives its ranges the same direction.
			if (IsFromMinToMax)
			{
				newRange.Min = bestStart;
				newRange.Max = bestEnd;
			}
			else
			{
				newRange.Min = bestEnd;
				newRange.Max = bestStart;
			}
		}

		private sealed class IntervalMinComparer : IComparer
		{
			public int Compare(object x, object y)
			{
				return ((Interval)x).MinValue.CompareTo(((Interval)y).MinValue);
			}
		}

		#endregion

		#region Geometry

		/// <summary>
		/// Gets the default relative thickness of the scale bar.
		/// </summary>
		protected virtual float DefaultThickness
		{
			get { return 0.05F; }
		}

		/// <summary>
		/// Gets or sets the thickness of the scale bar: relative to the gauge for linear scales,
		/// relative to the radius for radial scales.
		/// </summary>
		[NotifyParentProperty(true)]
		[Percentage(0f, 1f, 3)]
		[Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		[EldevexCategory(EldevexCategoryType.Layout)]
		[EldevexDescription("Scale.Thickness")]
		public float Thickness
		{
			get { return m_thickness; }
			set
			{
				if (value < 0)
					throw new ArgumentException("The thickness should not be negative.");
				m_thickness = Properties.Set(value, PropertyIndex.Thickness);
				InvalidateGauge();
			}
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeThickness() { return Properties.IsSet(PropertyIndex.Thickness); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetThickness() { m_thickness = Properties.Reset(PropertyIndex.Thickness, DefaultThickness); InvalidateGauge(); }

		/// <summary>
		/// The thickness in scale coordinates. A radial scale is drawn at unit radius, so its
		/// thickness is used as is; a linear scale is drawn in system units.
		/// </summary>
		internal float AppliedThickness
		{
			get
			{
				if (this is RadialScale || m_gauge == null)
					return Thickness;
				return m_gauge.RenderingSystem.ToSystemHeight(Thickness);
			}
		}

		/// <summary>
		/// True when the scale runs from Min up to Max (Min not above Max).
		/// </summary>
		internal bool IsFromMinToMax
		{
			get { return Min <= Max; }
		}

		/// <summary>
		/// Clamps a value between MinValue and MaxValue.
		/// </summary>
		internal double GetValueInRange(double value)
		{
			return Math.Min(MaxValue, Math.Max(MinValue, value));
		}

		/// <summary>
		/// A bound given as NaN is computed from the values shown.
		/// </summary>
		internal bool IsAutoMin()
		{
			return double.IsNaN(Min);
		}

		internal bool IsAutoMax()
		{
			return double.IsNaN(Max);
		}

		/// <summary>
		/// Maps a value to its coordinate on the scale.
		/// </summary>
		internal abstract float GetCoordinate(double value);

		/// <summary>
		/// Maps a coordinate on the scale back to its value.
		/// </summary>
		internal abstract double GetValue(float coordinate);

		/// <summary>
		/// Maps a point in scale coordinates to the value under it, for the given part of a
		/// dragged indicator.
		/// </summary>
		internal abstract double GetValue(PointF pt, IndicatorSubHitTests hitZone);

		/// <summary>
		/// The key under which dents at a coordinate compete for one label slot.
		/// </summary>
		internal abstract float GetTickmarkHashKey(float coordinate);

		internal abstract IAutoStepConfiguration CreateAutoStepConfiguration();

		internal IAutoStepConfiguration AutoStepConfiguration
		{
			get
			{
				if (m_autoStepConfiguration == null)
					m_autoStepConfiguration = CreateAutoStepConfiguration();
				return m_autoStepConfiguration;
			}
		}

		/// <summary>
		/// The factor applied to the label fonts by the label fitting of the current update.
		/// </summary>
		internal float FontSizeFactor
		{
			get { return m_tickmarkDentSet != null ? m_tickmarkDentSet.FontSizeFactorBeforeReset : 1F; }
		}

		#endregion

		#region Layers

		/// <summary>
		/// The layer of the scale's own drawing (strips, bar and sections).
		/// </summary>
		internal GraphicalLayerRootNode GraphicalScaleLayer
		{
			get { return m_scaleLayer; }
		}

		/// <summary>
		/// The first part of the scale layer, drawn beneath the bar.
		/// </summary>
		internal GraphicalLayerNode GraphicalBaseLayer
		{
			get { return m_baseLayer; }
		}

		#endregion

		#region Tree update

		/// <summary>
		/// The scale and its visible sections, the owners of the labels drawn on the scale.
		/// </summary>
		internal BaseSection[] GetLabeledSections()
		{
			ArrayList result = new ArrayList();
			result.Add(this);
			foreach (Section section in GetProcessedSections())
				result.Add(section);
			return (BaseSection[])result.ToArray(typeof(BaseSection));
		}

		/// <summary>
		/// The visible sections that overlap the scale.
		/// </summary>
		private Section[] GetProcessedSections()
		{
			ArrayList result = new ArrayList();
			foreach (Section section in m_sections)
			{
				if (section.Visible && section.MaxValue >= MinValue && section.MinValue <= MaxValue)
					result.Add(section);
			}
			return (Section[])result.ToArray(typeof(Section));
		}

		/// <summary>
		/// Collects the dents of the scale and of its sections; a section's dents replace the
		/// scale's where the section lies.
		/// </summary>
		private TickmarkDentSet ComputeTickmarkDents()
		{
			Section[] processedSections = GetProcessedSections();

			ResetTickmarks();
			foreach (Section section in processedSections)
				section.ResetTickmarks();

			TickmarkHash hash = new TickmarkHash(this);
			AddSectionTickmarks(this, new RangeInterval(this), hash);
			foreach (Section section in processedSections)
			{
				double min = Math.Max(section.MinValue, MinValue);
				double max = Math.Min(section.MaxValue, MaxValue);
				AddSectionTickmarks(section, new RangeInterval(section, min, max), hash);
			}

			return new TickmarkDentSet(hash.CleanAndSortTickmarks(processedSections));
		}

		private static void AddSectionTickmarks(BaseSection section, RangeInterval interval, TickmarkHash hash)
		{
			foreach (Tickmark tickmark in section.Tickmarks.GetTickmarksStartingWithLowPriorities())
				section.UpdateTickmarkHash(interval, tickmark, false, hash);
			section.AddClosedTickmarksIfNecessary(hash);
		}

		/// <summary>
		/// Rebuilds the tickmarks and labels of the scale and of its sections. A pass repeated for
		/// label fitting keeps the dents, with their offsets and font factor; a new update
		/// computes them again.
		/// </summary>
		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			base.rootNode_Update(sender, e);

			// A hidden scale draws no tickmarks, but it is still laid out, so that its indicators
			// keep their place.
			if (!Visible)
			{
				m_tickmarkDentSet = new TickmarkDentSet(new TickmarkDent[0]);
				m_isRepeatedPass = false;
				ResetTickmarks();
				foreach (Section section in m_sections)
					section.ResetTickmarks();
				return;
			}

			if (!m_isRepeatedPass || m_tickmarkDentSet == null)
			{
				m_tickmarkDentSet = ComputeTickmarkDents();
			}
			else
			{
				foreach (BaseSection section in GetLabeledSections())
					section.Tickmarks.RootNode.Items.Clear();
			}
			m_isRepeatedPass = false;

			foreach (BaseSection section in GetLabeledSections())
			{
				if (section.Tickmarks.Visible)
					section.Tickmarks.CreateTickmarks(e, m_tickmarkDentSet);
			}
		}

		/// <summary>
		/// Measures what the scale drew, lets the scale fit its labels and layout, and asks for
		/// another pass while the fitting is not final.
		/// </summary>
		private void rootNode_PostUpdate(object sender, PostUpdateEventArgs e)
		{
			if (m_tickmarkDentSet == null || m_gauge == null)
				return;

			LeafBoundingBoxSet labels = new LeafBoundingBoxSet();
			LeafBoundingBoxSet tickmarksAndLabels = new LeafBoundingBoxSet();
			LeafBoundingBoxSet scaleBoxes = new LeafBoundingBoxSet();
			LeafBoundingBoxSet scaleWithoutLabels = new LeafBoundingBoxSet();

			foreach (LeafBoundingBox box in e.ComputeBoundingBox(RootNode))
			{
				IHitTestTarget target = box.Target;
				LabelHitZoneTarget label = target as LabelHitZoneTarget;
				if (label != null)
				{
					// Marker labels belong to their indicator, not to the scale.
					if (label.LabeledObject is Tickmark)
					{
						labels.Add(box);
						tickmarksAndLabels.Add(box);
						scaleBoxes.Add(box);
					}
					continue;
				}
				if (target is Indicator)
					continue;
				if (target is TickmarkHitZoneTarget)
					tickmarksAndLabels.Add(box);
				scaleBoxes.Add(box);
				scaleWithoutLabels.Add(box);
			}

			ScalePostUpdateEventArgs args = new ScalePostUpdateEventArgs(this, e, m_tickmarkDentSet,
				labels, tickmarksAndLabels, scaleBoxes, scaleWithoutLabels,
				ComputeUserBoundingBoxInScaleCoordinate(e),
				e.PostUpdateCount >= c_maxPostUpdatePasses);

			PostUpdate(args);

			if (!args.CanBeFinalPass)
			{
				bool stepChanged = args.HasAnyMajorAutoStepComputationModeChanged;
				foreach (BaseSection section in GetLabeledSections())
					section.Tickmarks.HasMajorAutoStepComputationModeChanged = false;

				// A new step gives other dents, so they are computed again; otherwise the fitted
				// offsets and font factor are kept for the next pass.
				if (stepChanged)
					m_tickmarkDentSet = null;
				else
					m_tickmarkDentSet.ResetDirtyFlag();

				m_isRepeatedPass = true;
				e.UpdateAgain = true;
			}
			else
			{
				foreach (BaseSection section in GetLabeledSections())
					section.Tickmarks.HasMajorAutoStepComputationModeChanged = false;
			}
		}

		/// <summary>
		/// The user box of the gauge expressed in the coordinates of the scale root node.
		/// </summary>
		private RectangleF ComputeUserBoundingBoxInScaleCoordinate(PostUpdateEventArgs e)
		{
			RectangleF userBox = m_gauge.RenderingSystem.UserBoundingBox;
			GraphicalNode gaugeRoot = m_gauge.RootNode;
			if (gaugeRoot == null || gaugeRoot == RootNode)
				return userBox;
			using (Matrix transform = e.ComputeRelativeTransform(gaugeRoot, RootNode))
			{
				return GaugeUtils.TransformRectangle(transform, userBox);
			}
		}

		/// <summary>
		/// Fits the labels after an update. The base makes an automatic major step bigger where
		/// major labels of one section overlap; derived scales then fit fonts, offsets and layout.
		/// </summary>
		internal virtual void PostUpdate(ScalePostUpdateEventArgs e)
		{
			if (e.HasAnyMajorAutoStepComputationModeChanged)
				return;

			CollidingLabelEvaluator evaluator = new CollidingLabelEvaluator(e.LabelBoundingBoxes, this);
			if ((evaluator.Status & LabelCollidingStatus.MajorWithMajor) == 0)
				return;

			foreach (TickmarkCollidingPair pair in evaluator.CollidingMajorLabels)
			{
				if (pair.AreSameSections)
					UseBiggerMajorStep(pair.BaseSection1);
			}
		}

		private static void UseBiggerMajorStep(BaseSection section)
		{
			TickmarkSet tickmarks = section.Tickmarks;
			if (tickmarks.Major.IsAutoStep() &&
				tickmarks.MajorAutoStepComputation == MajorAutoStepComputationMode.BestStep &&
				!tickmarks.AreBestAndSecondToBestMajorStepEqual)
			{
				tickmarks.MajorAutoStepComputation = MajorAutoStepComputationMode.BiggerStepToBest;
			}
		}

		/// <summary>
		/// Set while the scale is being copied or reset, when its values must not be stored or
		/// read.
		/// </summary>
		internal bool StorageDisabled { get; set; }

		#endregion

		#region Property managers

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection(2);
			containers.Add(m_bar, PropertyIndex.Bar);
			containers.Add(m_customLabels, PropertyIndex.CustomLabels);
			return containers;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}

		#endregion

		#region Persistence

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			if (StorageDisabled)
				return;

			Properties.Save(writer);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Main))
				writer.Write("Main", m_main);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Thickness))
				writer.Write("Thickness", m_thickness);
			writer.WriteObject("Bar", m_bar, typeof(ScaleBar));
			writer.WriteCollection("Sections", m_sections, typeof(SectionCollection), null);
			writer.WriteCollection("Indicators", m_indicators, typeof(IndicatorCollection), null);
			writer.WriteObject("CustomLabels", m_customLabels, typeof(CustomLabelHash));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			if (StorageDisabled)
				return;

			Properties.Load(reader);
			bool reset = (reader.Style & PersistableStyle.KeepOldValues) == 0;
			bool found = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.Main))
			{
				bool main = false;
				found = reader.Read("Main", ref main);
				if (found)
					m_main = Properties.Set(main, PropertyIndex.Main);
			}
			if (reset && !found)
				m_main = Properties.Reset(PropertyIndex.Main, c_defaultMain);

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Thickness))
			{
				float thickness = 0;
				found = reader.Read("Thickness", ref thickness);
				if (found)
					m_thickness = Properties.Set(thickness, PropertyIndex.Thickness);
			}
			if (reset && !found)
				m_thickness = Properties.Reset(PropertyIndex.Thickness, DefaultThickness);

			// The collections and nested objects are read into the existing instances.
			if (Properties.ShouldSerialize(reader, PropertyIndex.Bar))
				reader.ReadObject("Bar", m_bar, typeof(ScaleBar), out found);
			if (Properties.ShouldSerialize(reader, PropertyIndex.Sections))
				reader.ReadCollection("Sections", m_sections, typeof(SectionCollection), null, out found);
			if (Properties.ShouldSerialize(reader, PropertyIndex.Indicators))
			{
				m_indicators.AllowMainObjectRemoval(true);
				try
				{
					reader.ReadCollection("Indicators", m_indicators, typeof(IndicatorCollection), null, out found);
				}
				finally
				{
					m_indicators.AllowMainObjectRemoval(false);
				}
			}
			if (Properties.ShouldSerialize(reader, PropertyIndex.CustomLabels))
				reader.ReadObject("CustomLabels", m_customLabels, typeof(CustomLabelHash), out found);
		}

		#endregion
	}
}
