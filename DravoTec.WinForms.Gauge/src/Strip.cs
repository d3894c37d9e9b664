/*
 * Stores the fill and thickness settings of a band drawn along a scale, and turns them into one
 * drawable range leaf on each tree update. LinearStrip and RadialStrip each add one placement
 * property and convert it, with Thickness, into AppliedRadius and AppliedThickness. The RangeLeaf
 * reads all values through a cached adapter. Each class in the chain keeps its own PropertyManager
 * that tracks which properties are set and dirty. Every persistence override handles its own class
 * and its base in a fixed order, and every setter stores through the manager and then invalidates
 * the gauge.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// A coloured band drawn along a scale between two values, beside or over the scale bar. Its
	/// fill is solid, a gradient from Color to AlternateColor, or a hatch pattern of both.
	/// </summary>
	[TypeConverter(typeof(StripTypeConverter))]
	public abstract class Strip : Range, IScaleElement, IHasTickness, IPropertyManagerContainer
	{
		/// <summary>
		/// Passes the strip's values to RangeLeaf without copying them: each member reads the strip
		/// when it is accessed, so property changes reach the leaf without a new adapter.
		/// </summary>
		private sealed class StripRangeLeafAdapter : IRangeLeafAdapter
		{
			private readonly Strip m_strip;

			public StripRangeLeafAdapter(Strip strip)
			{
				m_strip = strip;
			}

			float IRangeLeafAdapter.Radius => m_strip.AppliedRadius;

			float IRangeLeafAdapter.AppliedThickness => m_strip.AppliedThickness;

			/// <summary>
			/// Strips have no border of their own.
			/// </summary>
			BarBorder IRangeLeafAdapter.Border => null;

			/// <summary>
			/// The colour is read through the strip's explicit IColorable implementation, the same
			/// object that Support returns.
			/// </summary>
			Color IRangeLeafAdapter.Color => ((IColorable)m_strip).AppliedColor;

			Color IRangeLeafAdapter.AlternateColor => m_strip.AlternateColor;

			HatchStyle IRangeLeafAdapter.Pattern => m_strip.Pattern;

			StripFillType IRangeLeafAdapter.FillType => m_strip.FillType;

			double IRangeLeafAdapter.MinValue => m_strip.MinValue;

			double IRangeLeafAdapter.MaxValue => m_strip.MaxValue;

			bool IRangeLeafAdapter.UseFullRangeForGradient => m_strip.UseFullRangeForGradient;
		}

		/// <summary>
		/// Each constant is a slot in the PropertyManager and must equal the position of the
		/// matching name in PropertyNames; for example, Pattern = 2 pairs with "Pattern".
		/// </summary>
		private static class PropertyIndex
		{
			public const int FillType = 0;
			public const int AlternateColor = 1;
			public const int Pattern = 2;
			public const int UseFullRangeForGradient = 3;
			public const int Thickness = 4;
		}

		/// <summary>
		/// The order here sets the manager's slots, so reordering this array without changing
		/// PropertyIndex would mix up which property is marked as set.
		/// </summary>
		private static readonly string[] PropertyNames = new string[]
		{
			"FillType",
			"AlternateColor",
			"Pattern",
			"UseFullRangeForGradient",
			"Thickness"
		};

		/// <summary>
		/// This manager covers only the five Strip properties. LinearStrip and RadialStrip declare
		/// their own private manager for their extra property, and the two managers never share
		/// slots.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

		private const StripFillType c_defaultFillType = StripFillType.Solid;
		private const HatchStyle c_defaultPattern = HatchStyle.BackwardDiagonal;
		private const bool c_defaultUseFullRangeForGradient = false;
		/// <summary>
		/// Internal rather than private, so code outside this class can use the same default
		/// thickness.
		/// </summary>
		internal const float c_defaultThickness = 0.05f;

		private StripFillType m_fillType;
		private Color m_alternateColor;
		private HatchStyle m_pattern;
		private bool m_useFullRangeForGradient;
		private float m_thickness;
		/// <summary>
		/// Assigned only through IScaleElement.ParentScale. While it is null, RelatedGauge is null,
		/// PaletteTarget uses index -1 and the update adds no leaf.
		/// </summary>
		private Scale m_relatedScale;
		private StripRangeLeafAdapter m_adapter;

		internal Strip(double min, double max, Color color)
			: base(min, max, color)
		{
			// These start values match the Reset methods and the DefaultValue attributes, so a new
			// strip has no set properties to serialize.
			m_fillType = c_defaultFillType;
			m_alternateColor = Color.Empty;
			m_pattern = c_defaultPattern;
			m_useFullRangeForGradient = c_defaultUseFullRangeForGradient;
			m_thickness = c_defaultThickness;
		}

		#region Range / element links

		internal override Scale RelatedScale
		{
			get { return m_relatedScale; }
		}

		Scale IScaleElement.ParentScale
		{
			get { return m_relatedScale; }
			set { m_relatedScale = value; }
		}

		internal override BaseGauge RelatedGauge
		{
			// A detached strip has no gauge. LinearStrip's height conversion then falls back to
			// the raw relative value.
			get { return m_relatedScale != null ? m_relatedScale.RelatedGauge : null; }
		}

		/// <summary>
		/// A strip colours itself.
		/// </summary>
		internal override IColorable Support
		{
			get { return this; }
		}

		internal override bool IsMinValueClose
		{
			get { return true; }
		}

		internal override bool IsMaxValueClose
		{
			get { return true; }
		}

		/// <summary>
		/// Strips take the section colours of the palette by their position on the scale.
		/// </summary>
		internal override PaletteMappingTarget PaletteTarget
		{
			get
			{
				// The position in the scale's strip list picks the palette slot; for example, the
				// third strip asks for target 2. When the strip is detached or not in the list,
				// the index is -1.
				int index = m_relatedScale != null ? m_relatedScale.GetStripes().IndexOf(this) : -1;
				return PaletteProvider.GetRangePaletteTarget(index);
			}
		}

		internal IRangeLeafAdapter Adapter
		{
			get
			{
				// Built on first use and then reused, so every leaf made by later updates shares
				// one adapter.
				if (m_adapter == null)
					m_adapter = new StripRangeLeafAdapter(this);
				return m_adapter;
			}
		}

		#endregion

		#region Geometry

		/// <summary>
		/// The distance of the outer edge of the strip from the scale origin line, in scale
		/// coordinates.
		/// </summary>
		internal abstract float AppliedRadius { get; }

		/// <summary>
		/// The thickness in scale coordinates.
		/// </summary>
		internal abstract float AppliedThickness { get; }

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets how the strip is filled.
		/// </summary>
		[DefaultValue(c_defaultFillType)]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Strip.FillType")]
		public StripFillType FillType
		{
			get { return m_fillType; }
			set
			{
				// Properties.Set marks the slot as set and returns the value to store. The gauge
				// is then invalidated so it redraws with the new fill.
				m_fillType = Properties.Set(value, PropertyIndex.FillType);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets or sets the second colour of gradient and pattern fills.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Strip.AlternateColor")]
		public Color AlternateColor
		{
			get { return m_alternateColor; }
			set
			{
				m_alternateColor = Properties.Set(value, PropertyIndex.AlternateColor);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets or sets the hatch of pattern fills.
		/// </summary>
		[DefaultValue(c_defaultPattern)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Strip.Pattern")]
		public HatchStyle Pattern
		{
			get { return m_pattern; }
			set
			{
				m_pattern = Properties.Set(value, PropertyIndex.Pattern);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets or sets whether a gradient spans the whole scale rather than the strip alone.
		/// </summary>
		[DefaultValue(c_defaultUseFullRangeForGradient)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Strip.UseFullRangeForGradient")]
		public bool UseFullRangeForGradient
		{
			get { return m_useFullRangeForGradient; }
			set
			{
				m_useFullRangeForGradient = Properties.Set(value, PropertyIndex.UseFullRangeForGradient);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets or sets the thickness of the strip, relative to the gauge.
		/// </summary>
		[DefaultValue(c_defaultThickness)]
		[NotifyParentProperty(true)]
		[Percentage(0.005f, 1f, 3)]
		[EldevexCategory(EldevexCategoryType.Layout)]
		[EldevexDescription("Strip.Thickness")]
		public float Thickness
		{
			get { return m_thickness; }
			set
			{
				// Only negative values are rejected here; zero and values above 1 are stored as
				// given.
				if (value < 0)
					throw new ArgumentException("The thickness should not be negative.");
				m_thickness = Properties.Set(value, PropertyIndex.Thickness);
				InvalidateGauge();
			}
		}

		#endregion

		#region Tree

		/// <summary>
		/// The strip is one range leaf, rebuilt on each update.
		/// </summary>
		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			// The base update runs first. The leaf list is then cleared, so a leaf from the
			// previous update never survives when the strip is now hidden or detached.
			base.rootNode_Update(sender, e);
			RootNode.Items.Clear();
			if (!Visible || m_relatedScale == null)
				return;
			// A new leaf is built on every update, with the shared adapter and the owning scale.
			RootNode.Items.Add(new RangeLeaf(this, Adapter, m_relatedScale));
		}

		#endregion

		#region Property managers and persistence

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This class's manager is saved at the given level and index, and the base class at
			// level + 1, index 0. RestorePropertyManagers reads them in the same order, so the two
			// methods must change together.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			// The flags the base reported are combined with this class's manager, so a set or
			// dirty property at any level shows up in the result.
			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			// Base first, then this class's manager, the same chain as MakeSetDirty.
			base.ResetDirty();
			Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			Properties.MakeSetDirty();
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// The base writes its values first, then this manager. Each property is written only
			// when the manager says it should be serialized for this writer.
			base.Save(writer);
			Properties.Save(writer);
			if (Properties.ShouldSerialize(writer, PropertyIndex.FillType))
				writer.WriteEnum("FillType", (ulong)m_fillType, typeof(StripFillType));
			if (Properties.ShouldSerialize(writer, PropertyIndex.AlternateColor))
				writer.Write("AlternateColor", m_alternateColor);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Pattern))
				writer.WriteEnum("Pattern", (ulong)m_pattern, typeof(HatchStyle));
			if (Properties.ShouldSerialize(writer, PropertyIndex.UseFullRangeForGradient))
				writer.Write("UseFullRangeForGradient", m_useFullRangeForGradient);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Thickness))
				writer.Write("Thickness", m_thickness);
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			Properties.Load(reader);
			// Like the other elements, a load that does not keep old values resets what the
			// stream lacks.
			bool reset = (reader.Style & PersistableStyle.KeepOldValues) == 0;
			// found is set back to false before each property, so a value read earlier cannot stop
			// a later property from being reset.
			bool found = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.FillType))
			{
				StripFillType fillType = (StripFillType)reader.ReadEnum("FillType", typeof(StripFillType), out found);
				if (found)
					m_fillType = Properties.Set(fillType, PropertyIndex.FillType);
			}
			// For example, a reset-style load of a stream without FillType calls ResetFillType,
			// which restores Solid and clears the set flag. With KeepOldValues, the current value
			// stays.
			if (reset && !found)
				ResetFillType();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.AlternateColor))
			{
				Color color = Color.Empty;
				found = reader.Read("AlternateColor", ref color);
				if (found)
					m_alternateColor = Properties.Set(color, PropertyIndex.AlternateColor);
			}
			if (reset && !found)
				ResetAlternateColor();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Pattern))
			{
				HatchStyle pattern = (HatchStyle)reader.ReadEnum("Pattern", typeof(HatchStyle), out found);
				if (found)
					m_pattern = Properties.Set(pattern, PropertyIndex.Pattern);
			}
			if (reset && !found)
				ResetPattern();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.UseFullRangeForGradient))
			{
				bool useFullRange = false;
				found = reader.Read("UseFullRangeForGradient", ref useFullRange);
				if (found)
					m_useFullRangeForGradient = Properties.Set(useFullRange, PropertyIndex.UseFullRangeForGradient);
			}
			if (reset && !found)
				ResetUseFullRangeForGradient();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Thickness))
			{
				// The local starts at zero but is stored only when the read reports found, so a
				// missing entry never writes zero into the strip.
				float thickness = 0;
				found = reader.Read("Thickness", ref thickness);
				if (found)
					m_thickness = Properties.Set(thickness, PropertyIndex.Thickness);
			}
			if (reset && !found)
				ResetThickness();
		}

		/// <summary>
		/// Each ShouldSerialize and Reset pair follows the WinForms designer naming pattern; the
		/// designer finds the methods by name to decide whether to persist a value and whether to
		/// offer a reset.
		/// </summary>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeFillType() { return Properties.IsSet(PropertyIndex.FillType); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFillType() { m_fillType = Properties.Reset(PropertyIndex.FillType, c_defaultFillType); InvalidateGauge(); }

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeAlternateColor() { return Properties.IsSet(PropertyIndex.AlternateColor); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetAlternateColor() { m_alternateColor = Properties.Reset(PropertyIndex.AlternateColor, Color.Empty); InvalidateGauge(); }

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializePattern() { return Properties.IsSet(PropertyIndex.Pattern); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetPattern() { m_pattern = Properties.Reset(PropertyIndex.Pattern, c_defaultPattern); InvalidateGauge(); }

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeUseFullRangeForGradient() { return Properties.IsSet(PropertyIndex.UseFullRangeForGradient); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetUseFullRangeForGradient() { m_useFullRangeForGradient = Properties.Reset(PropertyIndex.UseFullRangeForGradient, c_defaultUseFullRangeForGradient); InvalidateGauge(); }

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeThickness() { return Properties.IsSet(PropertyIndex.Thickness); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetThickness() { m_thickness = Properties.Reset(PropertyIndex.Thickness, c_defaultThickness); InvalidateGauge(); }

		#endregion
	}

	/// <summary>
	/// A strip of a linear scale. Offset moves it across the scale, away from the bar.
	/// </summary>
	public sealed class LinearStrip : Strip
	{
		private const float c_defaultOffset = 0f;
		private float m_offset;
		/// <summary>
		/// A separate manager with one slot, index 0, for Offset. The literal 0 used below refers
		/// to this slot.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(new string[] { "Offset" }, new int[0]);

		public LinearStrip() : this(Range.c_defaultMin, Range.c_defaultMax) { }

		public LinearStrip(double min, double max) : this(min, max, Color.Empty) { }

		public LinearStrip(double min, double max, Color color)
			: base(min, max, color)
		{
			m_offset = c_defaultOffset;
		}

		/// <summary>
		/// Gets or sets the distance of the strip from the scale bar, relative to the gauge.
		/// </summary>
		[DefaultValue(c_defaultOffset)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Layout)]
		[EldevexDescription("LinearStrip.Offset")]
		public float Offset
		{
			get { return m_offset; }
			set
			{
				// Unlike Thickness, this setter does not check the sign, so negative offsets are
				// stored.
				m_offset = Properties.Set(value, 0);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Linear scales draw upward from y = 0, so the offset is measured upward too.
		/// </summary>
		internal override float AppliedRadius
		{
			// An offset of 0 gives a radius of 0, which puts the strip on the scale bar. Larger
			// offsets give more negative values after the height conversion.
			get { return -ToSystemHeight(m_offset); }
		}

		internal override float AppliedThickness
		{
			// Thickness goes through the same height conversion as the offset, so both applied
			// values use the same system units.
			get { return ToSystemHeight(Thickness); }
		}

		private float ToSystemHeight(float value)
		{
			BaseGauge gauge = RelatedGauge;
			// Without a gauge, the relative value is returned unconverted.
			return gauge != null ? gauge.RenderingSystem.ToSystemHeight(value) : value;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// LinearStrip takes the given level. Strip then saves at level + 1, and its base at
			// level + 2.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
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

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			Properties.Save(writer);
			if (Properties.ShouldSerialize(writer, 0))
				writer.Write("Offset", m_offset);
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			Properties.Load(reader);
			bool reset = (reader.Style & PersistableStyle.KeepOldValues) == 0;
			bool found = false;
			if (Properties.ShouldSerialize(reader, 0))
			{
				float offset = 0;
				found = reader.Read("Offset", ref offset);
				if (found)
					m_offset = Properties.Set(offset, 0);
			}
			if (reset && !found)
				ResetOffset();
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeOffset() { return Properties.IsSet(0); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetOffset() { m_offset = Properties.Reset(0, c_defaultOffset); InvalidateGauge(); }
	}

	/// <summary>
	/// A strip of a radial scale: a ring segment whose outer edge lies at Radius, relative to the
	/// scale radius.
	/// </summary>
	public sealed class RadialStrip : Strip
	{
		/// <summary>
		/// A default of 1 puts the strip's outer edge on the scale radius.
		/// </summary>
		private const float c_defaultRadius = 1f;
		private float m_radius;
		private PropertyManager Properties = new PropertyManager(new string[] { "Radius" }, new int[0]);

		public RadialStrip() : this(Range.c_defaultMin, Range.c_defaultMax) { }

		public RadialStrip(double min, double max) : this(min, max, Color.Empty) { }

		public RadialStrip(double min, double max, Color color)
			: base(min, max, color)
		{
			m_radius = c_defaultRadius;
		}

		/// <summary>
		/// Gets or sets the outer radius of the strip, relative to the scale radius.
		/// </summary>
		[DefaultValue(c_defaultRadius)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Layout)]
		[EldevexDescription("RadialStrip.Radius")]
		public float Radius
		{
			get { return m_radius; }
			set
			{
				// Negative radii throw; zero is accepted.
				if (value < 0)
					throw new ArgumentException("The radius should not be negative.");
				m_radius = Properties.Set(value, 0);
				InvalidateGauge();
			}
		}

		internal override float AppliedRadius
		{
			// Radial values are already relative to the scale radius, so they are returned without
			// conversion, unlike the linear heights.
			get { return m_radius; }
		}

		internal override float AppliedThickness
		{
			get { return Thickness; }
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Same level chain as LinearStrip: this manager first, then Strip's at level + 1.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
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

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			Properties.Save(writer);
			if (Properties.ShouldSerialize(writer, 0))
				writer.Write("Radius", m_radius);
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			Properties.Load(reader);
			// A reset-style load without a Radius entry goes back to 1; with KeepOldValues, the
			// current radius stays.
			bool reset = (reader.Style & PersistableStyle.KeepOldValues) == 0;
			bool found = false;
			if (Properties.ShouldSerialize(reader, 0))
			{
				float radius = 0;
				found = reader.Read("Radius", ref radius);
				if (found)
					m_radius = Properties.Set(radius, 0);
			}
			if (reset && !found)
				ResetRadius();
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeRadius() { return Properties.IsSet(0); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetRadius() { m_radius = Properties.Reset(0, c_defaultRadius); InvalidateGauge(); }
	}
}
