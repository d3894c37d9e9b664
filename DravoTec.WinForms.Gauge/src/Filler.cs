/*
 * Draws a bar-shaped indicator on a linear scale, running from an origin to the displayed value,
 * and keeps its four settings in a PropertyManager that tracks which of them are set or dirty and
 * persists them through Save and Load. Each setter stores the value returned by Properties.Set and
 * then calls InvalidateGauge. On a root-node update, a FillerTreeUpdater is built for the current
 * state. It works out the start and end coordinates and the drawing direction from Origin, then
 * picks one of three node factories from the style's metadata: a stretched composite image, a
 * tiled repeated image, or flat rectangles when the bar is too thin. Each node is offset across
 * the scale so that several fillers on one scale sit side by side with equal gaps.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.IO;
using System.ComponentModel;

using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Represents that indicator that consists of the filling.
	/// </summary>
	/// <remarks>
	/// The <see cref="Filler"/> class is the bar-shape indicator type. The filling is defined by the
	/// color. Two different fillings cannot be placed to the same place.
	/// </remarks>
	public sealed class Filler : Indicator, IPropertyManagerContainer
	{
		#region Construction

		/// <summary>
		/// Initializes a new instance of the <see cref="Filler"/> class using the default settings.
		/// </summary>
		public Filler() : this(s_defaultStyle)
		{}

		/// <summary>
		/// Initializes a new instance of the <see cref="Filler"/> class by setting the given style of
		/// the filling indicator to the given color.
		/// </summary>
		/// <param name="style">
		/// The value of the <see cref="FillerStyle"/>.
		/// </param>
		public Filler(FillerStyle style) : this(style, Color.Empty)
		{}

		/// <summary>
		/// Initializes a new instance of the <see cref="Filler"/> class by setting the given style of
		/// the filling indicator to the given color.
		/// </summary>
		/// <param name="style">The value of the <see cref="FillerStyle"/>.</param>
		/// <param name="color"><see cref="Indicator.Color"/></param>
		public Filler(FillerStyle style, Color color) : base(color)
		{
			// FillerStyle is set through its property, so it passes through Properties.Set and
			// InvalidateGauge. The other three fields are assigned their defaults directly,
			// without going through the property manager.
			FillerStyle = style;
			m_useFillerAsBar = c_defaultUseFillerAsBar;
			m_origin = c_defaultOrigin;
			m_originCustom = c_defaultOrginCustom;
		}

		#endregion

		#region Public properties

		#region UseFillerAsBar

		/// <summary>
		/// Shared by the DefaultValue attribute, the constructor and ResetUseFillerAsBar, so all
		/// three agree on the default.
		/// </summary>
		private const bool c_defaultUseFillerAsBar = false;

		/// <summary>
		/// Gets or sets a value that determines whether to use both the semi-transparent bar and the 
		/// filler. 
		/// </summary>
		/// <remarks>
		/// If the property value is <b>true</b> and the <see cref="Indicator.Color"/> property value is 
		/// <b>Transparent</b>, the bar under the filler becomes visible. If the property value
		/// is <b>false</b> and the <see cref="Indicator.Color"/> property value is <b>Transparent</b>,
		/// neither the filler nor the bar under it are displayed.
		/// </remarks>
		[DefaultValue(c_defaultUseFillerAsBar)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Filler.UseFillerAsBar")]
		public bool UseFillerAsBar
		{
			get
			{
				return m_useFillerAsBar;
			}
			set
			{
				// The PropertyIndex constant ties this value to its entry in PropertyNames, and
				// the field keeps whatever Properties.Set returns.
				m_useFillerAsBar = Properties.Set<bool>(value, PropertyIndex.UseFillerAsBar);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Used by the Reset methods to redraw the gauge after a property returns to its default.
		/// </summary>
		private void Repaint()
		{
			InvalidateGauge();
		}

		private bool m_useFillerAsBar;

		#endregion

		#region Origin

		private const FillerOrigin c_defaultOrigin = FillerOrigin.OriginAtMin;

		/// <summary>
		/// Gets or sets the point relative to which the filler value is represented.
		/// </summary>
		/// <exception cref="ArgumentException">Value specified is not a member of <see cref="FillerOrigin"/>.</exception>
		[DefaultValue(c_defaultOrigin)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexDescription("Filler.Origin")]
		public FillerOrigin Origin
		{
			get
			{
				return m_origin;
			}
			set
			{
				// Validation comes first, so an undefined enum value throws before the property
				// manager or the field changes.
				AutoEnum.ValidateFillerOrigin(value);
				m_origin = Properties.Set<FillerOrigin>(value, PropertyIndex.Origin);
				InvalidateGauge();
			}
		}

		private FillerOrigin m_origin;

		#endregion

		#region OriginCustom
		private const double c_defaultOrginCustom = 0;

		/// <summary>
		/// Gets or sets the origin of the filler.
		/// </summary>
		/// <remarks>
		/// <para>
		/// The <b>OriginCustom</b> property determines the origin value of the indicator, taking into account
		/// the magnitude of difference between this value and the indicator value.
		/// </para>
		/// </remarks>
		[DefaultValue(c_defaultOrginCustom)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Filler.OriginCustom")]
		public double OriginCustom
		{
			get
			{
				return m_originCustom;
			}
			set
			{
				m_originCustom = Properties.Set<double>(value, PropertyIndex.OriginCustom);
				InvalidateGauge();
			}
		}

		private double m_originCustom;

		#endregion

		#region FillerStyle

		/// <summary>
		/// A static readonly field cannot appear in a DefaultValue attribute, so
		/// ShouldSerializeFillerStyle and ResetFillerStyle decide serialization and reset for this
		/// property instead.
		/// </summary>
		private static readonly FillerStyle s_defaultStyle = DravoTec.WinForms.Gauge.FillerStyle.Filler13;

		/// <summary>
		/// Gets or sets the filling style.
		/// </summary>
		/// <value>Default value is <b>Filler13</b>.</value>
		/// <seealso cref="Filler"/>
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[RefreshProperties(RefreshProperties.All)]
		[System.ComponentModel.Editor("DravoTec.Designer.Gauge.StyleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		[EldevexDescription("Filler.Style")]
		public FillerStyle FillerStyle
		{
			get
			{
				return m_fillerStyle;
			}
			set
			{
				m_fillerStyle = Properties.Set<FillerStyle>(value, PropertyIndex.FillerStyle);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Forwards both ways to FillerStyle and is hidden from the property grid, so old code
		/// still compiles while only FillerStyle is shown.
		/// </summary>
		[Obsolete("Property Style is obsolete. Use FillerStyle instead.")]
		[Browsable(false)]
		public FillerStyle Style
		{
			get 
			{
				return FillerStyle;
			}
			set 
			{
				FillerStyle = value;
			}
		}

		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeStyle()
		{
			// Always false, so the designer never writes the obsolete Style property; the value is
			// written once, under FillerStyle.
			return false;
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public bool ShouldSerializeFillerStyle()
		{
			// The designer writes FillerStyle only when it differs from the static default, using
			// FillerStyle's inequality operator.
			return FillerStyle != s_defaultStyle;
		}

		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFillerStyle()
		{
			FillerStyle = s_defaultStyle;
		}

		private FillerStyle m_fillerStyle;

		#endregion

		#endregion

		#region Internal methods

		/// <unmanaged/>
		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			base.rootNode_Update(sender, e);

			// A new updater is built on every update, so its coordinates and direction reflect the
			// value, origin and scale as they are at this moment.
			FillerTreeUpdater updater = new FillerTreeUpdater(this);
			updater.UpdateRootNode(e);
		}

		#endregion		
	
		#region IPropertyManagerContainer

		/// <summary>
		/// Entries in this manager are addressed by the PropertyIndex constants, which must match
		/// the positions in PropertyNames.
		/// </summary>
		PropertyManager Properties = new PropertyManager(PropertyNames, new int[1] {PropertyIndex.FillerStyle});

		PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This filler's state is written at the given level and index before the base class
			// writes at level + 1, index 0. RestorePropertyManagers reads in the same order, so
			// the two methods must change together.
			Properties.SaveState(savedPropertyManagers, level, index);
			
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			// The result reports a set or dirty property if either this filler's manager or any
			// base-level manager reports one.
			isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
			isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Mirrors ResolveNestedProperties: this filler's entry is read first, then the base
			// class reads at level + 1.
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			Properties.MakeSetDirty();
		}

		/// <summary>
		/// Order must match PropertyIndex; for example, index 2 selects "OriginCustom".
		/// </summary>
		private static readonly string[] PropertyNames = new string[4] 
		{
			"UseFillerAsBar",
			"Origin",
			"OriginCustom",
			"FillerStyle"
		};

		private static class PropertyIndex
		{
			public const int UseFillerAsBar = 0;
			public const int Origin = 1;
			public const int OriginCustom = 2;
			public const int FillerStyle = 3;
		}
		#endregion

		#region Serialize

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// The write order is base, manager, UseFillerAsBar, Origin, OriginCustom, FillerStyle,
			// and Load reads back in that same sequence.
			base.Save(writer);
			
			Properties.Save(writer);

			PersistableStyle style = writer.Style;
			
			// Each of the first three values is written only when the manager says it should be
			// for this writer.
			if (Properties.ShouldSerialize(writer, PropertyIndex.UseFillerAsBar))
				writer.Write("UseFillerAsBar", m_useFillerAsBar);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Origin))
				writer.WriteEnum("Origin", (ulong)m_origin, typeof(FillerOrigin));
			if (Properties.ShouldSerialize(writer, PropertyIndex.OriginCustom))
				writer.Write("OriginCustom", m_originCustom);
			// FillerStyle is written with no ShouldSerialize check, so it is always present in
			// saved output.
			writer.WriteObject("FillerStyle", m_fillerStyle, typeof(FillerStyle));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);

			PersistableStyle style = reader.Style;
			// When the stream style lacks PropertyCollectionsDirtyOnly, any property missing from
			// the stream is reset to its default. With the flag present, missing properties keep
			// their current values.
			bool resetCollections = ((style & PersistableStyle.PropertyCollectionsDirtyOnly) == 0);
			bool isPropertySerialized;
		
			if (Properties.ShouldSerialize(reader, PropertyIndex.UseFillerAsBar))
			{
				bool useFillerAsBar = false;
				// Read reports whether the entry was present. Only then does the read value go
				// through Properties.Set, so the local false is never stored from an absent entry.
				isPropertySerialized = reader.Read("UseFillerAsBar", ref useFillerAsBar);
				if (isPropertySerialized)
					m_useFillerAsBar = Properties.Set<bool>(useFillerAsBar, PropertyIndex.UseFillerAsBar);
			}
			else
				isPropertySerialized = false;
			if (resetCollections && !isPropertySerialized)
				ResetUseFillerAsBar();

			if (Properties.ShouldSerialize(reader, PropertyIndex.Origin))
			{
				// ReadEnum reports presence through its out argument, which drives both the
				// assignment here and the reset check below.
				FillerOrigin val = (FillerOrigin)reader.ReadEnum("Origin", typeof(FillerOrigin), out isPropertySerialized);
				if (isPropertySerialized)
					m_origin = Properties.Set<FillerOrigin>(val, PropertyIndex.Origin);
			}
			else
				isPropertySerialized = false;
			if (resetCollections && !isPropertySerialized)
				ResetOrigin();

			if (Properties.ShouldSerialize(reader, PropertyIndex.OriginCustom))
			{
				double originCustom = 0;
				isPropertySerialized = reader.Read("OriginCustom", ref originCustom);
				if (isPropertySerialized)
					m_originCustom = Properties.Set<double>(originCustom, PropertyIndex.OriginCustom);
			}
			else
				isPropertySerialized = false;
			if (resetCollections && !isPropertySerialized)
				ResetOriginCustom();

			if (Properties.ShouldSerialize(reader, PropertyIndex.FillerStyle))
			{
				// The current style is passed in, and the field is replaced only when the stream
				// actually contained a FillerStyle entry.
				FillerStyle val = (FillerStyle)reader.ReadObject("FillerStyle", m_fillerStyle, typeof(FillerStyle), out isPropertySerialized);
				if (isPropertySerialized)
					m_fillerStyle = val;
			}
			else
				isPropertySerialized = false;
			// Unlike the other three, this reset assigns a freshly constructed FillerStyle
			// straight to the field, without the property manager and without InvalidateGauge.
			if (resetCollections && !isPropertySerialized)
				m_fillerStyle = new FillerStyle();
		}

		#region UseFillerAsBar Serialization

		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeUseFillerAsBar()
		{
			// The designer writes UseFillerAsBar only when the manager marks it as explicitly set,
			// whatever its value is.
			return Properties.IsSet(PropertyIndex.UseFillerAsBar);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetUseFillerAsBar()
		{
			// Properties.Reset is given the default and returns the value to store, which keeps
			// the field and the manager consistent.
			m_useFillerAsBar = Properties.Reset<bool>(PropertyIndex.UseFillerAsBar, c_defaultUseFillerAsBar);
			Repaint();
		}
		#endregion

		#region Origin Serialization

		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeOrigin()
		{
			// Same rule as UseFillerAsBar: Origin is written only when it has been set.
			return Properties.IsSet(PropertyIndex.Origin);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetOrigin()
		{
			// Restores OriginAtMin through the manager, then redraws.
			m_origin = Properties.Reset<FillerOrigin>(PropertyIndex.Origin, c_defaultOrigin);
			Repaint();
		}
		#endregion

		#region OriginCustom Serialization

		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeOriginCustom()
		{
			// OriginCustom is written only when set, so a value explicitly set to 0 is still
			// written.
			return Properties.IsSet(PropertyIndex.OriginCustom);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetOriginCustom()
		{
			// Restores the default of 0 through the manager, then redraws.
			m_originCustom = Properties.Reset<double>(PropertyIndex.OriginCustom, c_defaultOrginCustom);
			Repaint();
		}
		#endregion

		#endregion

		#region Updating graphical tree

		/// <summary>
		/// Computes the layout once in its constructor and then serves as the Provider that every
		/// node factory reads its coordinates, thickness, metadata and scale from.
		/// </summary>
		private sealed class FillerTreeUpdater
		{
			#region Construction

			public FillerTreeUpdater(Filler filler)
			{
				// Must be assigned first, because RelatedScale and the other properties read
				// through m_filler.
				m_filler = filler;
				m_fromLeftToRight = true;

				// With OriginAtMin on a normal scale of min 0 and value 40, start is coord(0) and
				// end is coord(40), drawn left to right. On an inverted scale, start is
				// coord(value) and end is coord(Min), with the direction reversed.
				if (filler.Origin == FillerOrigin.OriginAtMin)
				{
					double startValue, endValue;
					if (RelatedScale.Inverted)
					{
						startValue = filler.ValueDisplayed;
						endValue = RelatedScale.Min;
						m_fromLeftToRight = false;
					}
					else
					{
						startValue = RelatedScale.Min;
						endValue = filler.ValueDisplayed;
					}
					m_startCoordinate = RelatedScale.GetCoordinate(startValue);
					m_endCoordinate = RelatedScale.GetCoordinate(endValue);
				}
				else
				{
					m_startCoordinate = RelatedScale.GetCoordinate(filler.OriginCustom);
					m_endCoordinate = RelatedScale.GetCoordinate(filler.ValueDisplayed);

					// With a custom origin of 50 and a value of 20, if coord(50) exceeds
					// coord(20), the two are swapped so that start is less than end and the flag
					// records right-to-left. Equal coordinates also count as reversed.
					if (m_startCoordinate >= m_endCoordinate)
					{
						ShareUtils.Swap<float>(ref m_startCoordinate, ref m_endCoordinate);
						m_fromLeftToRight = false;
					}
				}
			}
			
			#endregion

			#region Public and inner properties

			#region IFiller

			private double AdjustedCustomOrigin
			{
				get { return Math.Min(Math.Max(RelatedScale.MinValue, m_filler.OriginCustom), RelatedScale.MaxValue); }
			}

			public IMetaDataFiller MetaData
			{
				// Looked up from ResourceLibrary.Current on every access. The factories cast it to
				// MetaDataRepeater or MetaDataFiller, depending on the Repeater flag checked in
				// UpdateRootNode.
				get { return ResourceLibrary.Current.GetFiller(m_filler.FillerStyle); }
			}

			public FillerOrigin Origin
			{
				get { return m_filler.Origin; }
			}

			public double OriginCustom
			{
				get { return m_filler.OriginCustom; }
			}

			public int FillerCount
			{
				// Counts every Filler on the scale. Together with FillerIndex, this drives
				// Thickness and SetFillerLocation.
				get { return m_filler.RelatedScale.IndicatorCount(typeof(Filler)); }
			}

			public int FillerIndex
			{
				get { return m_filler.RelatedScale.RelativeIndexOf(m_filler); }
			}

			public RangeIntervalCollection CreateRangeIntervals()
			{
				// May return null. Both the thin and the tiled factories then fall back to the
				// filler's own color.
				return m_filler.CreateRangeIntervals(m_filler.UseRangeColor);
			}

			#endregion

			#region IFillable

			public LinearScale RelatedScale
			{
				// The cast throws InvalidCastException if the filler's scale is not a LinearScale.
				get { return (LinearScale)m_filler.RelatedScale; }
			}

			public float Thickness
			{
				// Splits the scale's thickness among its fillers and scales it by FillerVolume;
				// for example, 30 / 2 * 0.5 = 7.5.
				get { return RelatedScale.AppliedThickness / FillerCount * RelatedScale.FillerVolume; }
			}

			public float StartCoordinate
			{
				get { return m_startCoordinate; }
			}

			public float EndCoordinate
			{
				get { return m_endCoordinate; }
			}

			public bool FromLeftToRight
			{
				get { return m_fromLeftToRight; }
			}
			#endregion

			#endregion

			#region Methods

			#region UpdateRootNode
			public void UpdateRootNode(UpdateEventArgs e)
			{
				// Clearing first means an invisible filler, zero thickness or a zero-size scale
				// leaves an empty root node rather than stale nodes.
				m_filler.RootNode.Items.Clear();

				if ((!m_filler.Visible) || Thickness == 0 || RelatedScale.Size == 0)
					return ;

				BaseFillerNodeFactory factory;
				// A repeater style tiles an image, or draws rectangles when it is too thin to
				// tile. Any other style stretches a single composite image.
				if (MetaData.Repeater)
				{
					if (UseThinFiller(e))
						factory = new ThinRepeaterNodeFactory(this);
					else
						factory = new RepeaterNodeFactory(this);
				}
				else
					factory = new FillerNodeFactory(this);


				if (m_filler.UseFillerAsBar)
				{
					// The bar uses the scale's Bar coloring but the filler as its hit target, and
					// it is added to Items before the filler node.
					GraphicalNode fillerBarNode = factory.CreateFillerBarNode(m_filler.RelatedScale.Bar, m_filler);
					if (fillerBarNode != null)
					{
						SetFillerLocation(fillerBarNode);
						m_filler.RootNode.Items.Add(fillerBarNode);
					}
				}

				// The filler acts as both its own color source and its own hit target.
				GraphicalNode fillerNode = factory.CreateFillerNode(m_filler, m_filler);
				if (fillerNode != null)
				{
					SetFillerLocation(fillerNode);
					m_filler.RootNode.Items.Add(fillerNode);
				}
			}

			private bool UseThinFiller(UpdateEventArgs e)
			{
				float oneLogicalPixel = ShareUtils.ComputePixelSize(1, e.Transform);
				// With one pixel equal to 0.5 logical units and a critical size of 4, the
				// threshold is 2, so a thickness of 1.5 selects the thin factory.
				return (Thickness < oneLogicalPixel*AssemblySettings.Current.CriticalPixelSize);
			}

			private void SetFillerLocation(GraphicalNode node)
			{
				// The leftover thickness is split into FillerCount + 1 equal gaps. For example, an
				// applied thickness of 30, a thickness of 6 and 3 fillers give a gap of 3.
				float totalThickness = RelatedScale.AppliedThickness - Thickness * FillerCount;
				float gap = totalThickness / (1 + FillerCount);

				float coordinate = 0;
				// Continuing that example, filler centers land at -6, -15 and -24 for indices 0, 1
				// and 2, spaced Thickness + gap apart. Only the cross-scale Y offset is set.
				for (int i = 0; i <= FillerIndex; i ++)
				{
					if (i == 0)
						coordinate = -(Thickness/2 + gap);
					else
					{
						coordinate -= gap;
						coordinate -= Thickness;
					}
				}

				node.Offset = new PointF(0, coordinate);
			}

			#region ThinRepeaterNodeFactory

			/// <summary>
			/// Draws flat rectangles Thickness tall with their top edge at 0 in place of images.
			/// The Interval overload converts values to ordered coordinates, and the bar spans
			/// MinValue to MaxValue.
			/// </summary>
			private abstract class BaseThinFillerNodeFactory : BaseFillerNodeFactory
			{
				public BaseThinFillerNodeFactory(FillerTreeUpdater provider) : base(provider)
				{
				}
				protected GraphicalLeaf CreateFilledRectangle(IColorable colorable, IHitTestTarget target, float startCoordinate, float endCoordinate)
				{
					// Width is the absolute difference of the two coordinates, so the left edge
					// must be the smaller coordinate, which the Interval overload guarantees.
					return new FilledRectangleGraphicalLeaf(new RectangleF(new PointF(startCoordinate, 0), new SizeF(Math.Abs(startCoordinate - endCoordinate), Provider.Thickness)), target, colorable);
				}
				protected GraphicalLeaf CreateFilledRectangle(IColorable colorable, IHitTestTarget target, Interval interval)
				{
					float start = Provider.RelatedScale.GetCoordinate(interval.MinValue);
					float end = Provider.RelatedScale.GetCoordinate(interval.MaxValue);
					return CreateFilledRectangle(colorable, target, Math.Min(start, end), Math.Max(start, end));
				}
				protected Interval CreateScaleInterval()
				{
					return new Interval(Provider.RelatedScale.MinValue, Provider.RelatedScale.MaxValue);
				}
				public override GraphicalNode CreateFillerBarNode(IColorable colorable, IHitTestTarget target)
				{
					GraphicalNode node = new GraphicalNode();
					node.Items.Add(CreateFilledRectangle(colorable, target, CreateScaleInterval()));
					return node;
				}
			}

			private sealed class ThinRepeaterNodeFactory : BaseThinFillerNodeFactory
			{
				public ThinRepeaterNodeFactory(FillerTreeUpdater provider) : base(provider)
				{
				}
				public override GraphicalNode CreateFillerNode(IColorable colorable, IHitTestTarget target)
				{
					GraphicalNode node = new GraphicalNode();
					RangeIntervalCollection rangeIntervals = Provider.CreateRangeIntervals();
					if (rangeIntervals != null)
					{
						foreach (RangeInterval interval in rangeIntervals)
						{
							// An interval whose BaseRange is the scale itself uses the filler's
							// color; any other interval takes its range's Support color.
							IColorable useColorable = ((object)interval.BaseRange == (object)Provider.RelatedScale) ? colorable : interval.BaseRange.Support;
							node.Items.Add(CreateFilledRectangle(useColorable, target, interval));
						}
					}
					else
						node.Items.Add(CreateFilledRectangle(colorable, target, Provider.StartCoordinate, Provider.EndCoordinate));
					return node;
				}
			}
			#endregion

			#endregion

			#region FillerDravoTecNodeFactory
			private abstract class BaseFillerNodeFactory
			{
				public abstract GraphicalNode CreateFillerNode(IColorable colorable, IHitTestTarget target);
				public abstract GraphicalNode CreateFillerBarNode(IColorable colorable, IHitTestTarget target);

				protected BaseFillerNodeFactory(FillerTreeUpdater provider)
				{
					m_provider = provider;
				}

				public FillerTreeUpdater Provider
				{
					get { return m_provider; }
				}

				private readonly FillerTreeUpdater m_provider;
			}

			#endregion

			#region RepeaterNodeFactory
			private sealed class RepeaterNodeFactory : BaseFillerNodeFactory
			{
				public RepeaterNodeFactory(FillerTreeUpdater provider) : base(provider)
				{
					// Thickness 10 with a relative height of 1 gives a leaf size of 10; a relative
					// width of 2 gives a tile length of 20. A gap fraction of 0.25 gives a gap of
					// 5.
					MetaDataRepeater repeater=(MetaDataRepeater)Provider.MetaData;
					m_dimension = new ImageLeafDimension(NonCompositeImage);

					m_leafSize = Provider.Thickness / m_dimension.RelativeHeight;
					m_repeaterLength = m_dimension.RelativeWidth * m_leafSize;

					float gap = repeater.GapInPercentOfWidth * m_dimension.RelativeWidth * m_leafSize;
					float scaleLength = provider.RelatedScale.Size;

					// For a scale 200 long: floor(195 / 25) = 7 tiles. The adjusted gap (200 -
					// 140) / 6 = 10 spreads the leftover space evenly between the tiles.
					int count = (int)Math.Floor((scaleLength-gap) / (m_repeaterLength + gap));

					if (count > 1)
						m_adjustedGap = (scaleLength - count*m_repeaterLength) / (count - 1);
					else
					{
						if (count == 0)
							m_adjustedGap = 0;
					}
				}

				private CachedImage NonCompositeImage
				{
					get
					{
						MetaDataRepeater repeater=(MetaDataRepeater)Provider.MetaData;
						// The tile image is taken from the owning gauge's image cache, keyed by
						// the repeater's Image.
						return Provider.RelatedScale.RelatedGauge.Cache[repeater.Image];
					}
				}
					private GraphicalNode CreateFillerNode(IColorable colorable, IHitTestTarget target, RangeIntervalCollection rangeIntervals, float startCoordinate, float endCoordinate)
					{
						MetaDataRepeater repeater=(MetaDataRepeater)Provider.MetaData;
						LinearScale scale = Provider.RelatedScale;
						CachedImage img = NonCompositeImage;

						GraphicalNode node = new GraphicalNode();
						// Tiling starts at the start coordinate when drawing left to right,
						// otherwise at the end, and steps by the tile length plus the adjusted gap
						// in that direction.
						float currCoordinate = (Provider.FromLeftToRight) ? startCoordinate : endCoordinate;
						float direction = Provider.FromLeftToRight? 1 : -1;
						while (true)
						{
							IColorable useColorable = colorable;
							if (rangeIntervals != null)
							{
								double val = scale.GetValue(currCoordinate + m_leafSize*m_dimension.RelativeWidth*direction);
								foreach (RangeInterval interval in rangeIntervals)
								{
									// For the first interval not based on the scale itself whose
									// ordered coordinate span contains either edge of the tile,
									// the tile takes that range's Support color.
									if (interval.BaseRange != scale)
									{
										float minCoordinate = scale.GetCoordinate(interval.MinValue);
										float maxCoordinate = scale.GetCoordinate(interval.MaxValue);

										if (minCoordinate >= maxCoordinate)
											ShareUtils.Swap<float>(ref minCoordinate, ref maxCoordinate);

										Interval intervalCoordinates=new Interval(minCoordinate, maxCoordinate);

										if (intervalCoordinates.Contains(currCoordinate) || intervalCoordinates.Contains(currCoordinate + m_leafSize*m_dimension.RelativeWidth*direction))
										{
											useColorable = interval.BaseRange.Support;
											break;
										}
									}
								}
							}

							// Stops when the next tile's far edge would pass the limit. For
							// example, start 0, end 70, length 20, gap 10: tiles at 0 and 30, then
							// 60 would reach 80 and stops. Rounding to five decimals keeps float
							// drift from dropping a tile that ends exactly on the limit.
							float nextcoordinate=(float)Math.Round((double)(currCoordinate + m_repeaterLength*direction), 5);

							if (Provider.FromLeftToRight && nextcoordinate > endCoordinate)							
								break;
							if (!Provider.FromLeftToRight && nextcoordinate < startCoordinate)							
								break;

							ImageLeaf imgLeaf = new ImageLeaf(target, useColorable, img);
							// The image is centred half a tile width from the current edge, in the
							// drawing direction.
							imgLeaf.Offset = new PointF(currCoordinate + m_leafSize * m_dimension.RelativeWidth / 2 * direction, 0);
							imgLeaf.Size = m_leafSize;

							node.Items.Add(imgLeaf);

							currCoordinate += (m_repeaterLength + m_adjustedGap) * direction;
						}

						return node;
					}

				public override GraphicalNode CreateFillerNode(IColorable colorable, IHitTestTarget target)
				{
					return CreateFillerNode(colorable, target, Provider.CreateRangeIntervals(), Provider.StartCoordinate, Provider.EndCoordinate);
				}
				public override GraphicalNode CreateFillerBarNode(IColorable colorable, IHitTestTarget target)
				{
					// With OriginAtMin, the bar is tiled over the whole scale. With a custom
					// origin, it is tiled as two runs from the origin out to each end, so the
					// tiles line up with the filler on both sides.
					if (Provider.Origin == FillerOrigin.OriginAtMin)						
					{
						float start = Provider.RelatedScale.GetCoordinate(Provider.RelatedScale.Min);
						float end = Provider.RelatedScale.GetCoordinate(Provider.RelatedScale.Max);

						return CreateFillerNode(colorable, target, null, Math.Min(start, end), Math.Max(start, end));						
					}
					else
					{
						float coord1 = Provider.RelatedScale.GetCoordinate(Provider.RelatedScale.Min);
						float coord2 = Provider.RelatedScale.GetCoordinate(Provider.OriginCustom);
						float coord3 = Provider.RelatedScale.GetCoordinate(Provider.RelatedScale.Max);

						GraphicalNode node = new GraphicalNode();
						node.Items.Add(CreateFillerNode(colorable, target, null, Math.Min(coord2, coord3), Math.Max(coord2, coord3)));
						node.Items.Add(CreateFillerNode(colorable, target, null, Math.Min(coord2, coord1), Math.Max(coord2, coord1)));
						return node;
					}
				}

				private readonly float m_leafSize;
				private readonly float m_adjustedGap;
				private readonly ImageLeafDimension m_dimension;
				private readonly float m_repeaterLength;
			}
			#endregion

			#region FillerNodeFactory
			private sealed class FillerNodeFactory : BaseFillerNodeFactory
			{
				public FillerNodeFactory(FillerTreeUpdater provider) : base(provider)
				{}

				/// <summary>
				/// Gives CompositeImageLeaf the span, thickness and coverage. Right-to-left drawing
				/// flips the image and clips it from the left.
				/// </summary>
				private class FillerCompositeImageConfiguration : ICompositeImageConfiguration
				{
					public FillerCompositeImageConfiguration(FillerTreeUpdater provider, float startCoordinate, float endCoordinate)
					{
						m_provider = provider;
						m_startCoordinate = startCoordinate;
						m_endCoordinate = endCoordinate;
					}

					Flipping ICompositeImageConfiguration.Flipping
					{
						get
						{
							if (m_provider.FromLeftToRight)
								return Flipping.NoFlip;
							return Flipping.Flip;
						}
					}

					float ICompositeImageConfiguration.Thickness
					{
						get { return m_provider.Thickness; }
					}

					float ICompositeImageConfiguration.LeftPosition
					{
						get { return m_startCoordinate; }
					}

					float ICompositeImageConfiguration.RightPosition
					{
						get { return m_endCoordinate; }
					}

					bool ICompositeImageConfiguration.ClippingFromLeft
					{
						get { return !(m_provider.FromLeftToRight); }
					}

					bool ICompositeImageConfiguration.UseLeft
					{
						get { return true; }
					}

					bool ICompositeImageConfiguration.UseRight
					{
						get { return true; }
					}

					FillerCoverage ICompositeImageConfiguration.Coverage
					{
						get 
						{
							MetaDataFiller filler = (MetaDataFiller)m_provider.MetaData;
							return filler.Coverage;
						}
					}

					private readonly FillerTreeUpdater m_provider;
					private readonly float m_startCoordinate;
					private readonly float m_endCoordinate;
				}

				public override GraphicalNode CreateFillerNode(IColorable colorable, IHitTestTarget target)
				{
					// Stretches one composite image from StartCoordinate to EndCoordinate.
					return new CompositeImageLeaf(target, colorable, (MetaDataFiller)Provider.MetaData, new FillerCompositeImageConfiguration(Provider, Provider.StartCoordinate, Provider.EndCoordinate));
				}

				public override GraphicalNode CreateFillerBarNode(IColorable colorable, IHitTestTarget target)
				{
					float start = Provider.RelatedScale.GetCoordinate(Provider.RelatedScale.Min);
					float end = Provider.RelatedScale.GetCoordinate(Provider.RelatedScale.Max);

					// The bar image spans the scale from Min to Max, with the coordinates ordered
					// so the left position is the smaller one.
					return new CompositeImageLeaf(target, colorable, (MetaDataFiller)Provider.MetaData, new FillerCompositeImageConfiguration(Provider, Math.Min(start, end), Math.Max(start, end)));													
				}
			}
			#endregion

			#endregion

			#region Fields
			/// <summary>
			/// Set once in the constructor; the factories read these values through the updater's
			/// properties.
			/// </summary>
			private readonly Filler m_filler;
			private readonly bool m_fromLeftToRight;
			private readonly float m_startCoordinate;
			private readonly float m_endCoordinate;
			#endregion
		}
		#endregion
	}
}
