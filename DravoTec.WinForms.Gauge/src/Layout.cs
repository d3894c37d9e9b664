/*
 * Stores where a gauge element is placed and turns that into a drawing location. LayoutAttributes
 * holds the alignment, target and anchor point, and records in a PropertyManager which of them
 * were set. Save writes only set values. Load reads them back and, on a full load, resets any that
 * are missing. Every change invalidates the parent's gauge. Aligner reads an element's
 * LayoutAttributes and the gauge orientation and maps ContentAlignment to StringAlignment,
 * rotating the docking on vertical gauges. ComputeLocation then uses Offseter to shift from the
 * center by the element's size and adds either the anchor point or a docking position on the user
 * bounding box.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using SysaVo.WinForms.Internal;
using ELDEVEX = DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Layout settings owned by one element that implements IHasLayout; the element is reached
	/// through m_parent for redraws, for the related gauge and for designer services.
	/// </summary>
	[System.ComponentModel.TypeConverter(typeof(Designer.LayoutAttributesTypeConverter))]
	public class LayoutAttributes : DravoTec.WinForms.Gauge.Primitives.IElement, DravoTec.WinForms.Gauge.Designer.Services.IGaugeServiceProviderContainer, IPersistable, IPropertyManagerContainer
	{
		// Constructor
		internal LayoutAttributes(DravoTec.WinForms.Gauge.Primitives.IHasLayout parent, bool isLeafRotatedWithOrientation)
		{
			// The parent is not checked for null, so a null parent only fails when a property
			// setter, reset or gauge lookup first dereferences it.
			m_parent = parent;
			// Read by Aligner.ComputeLocation: on a vertical gauge a true value swaps the
			// element's width and height and shifts its center by the original height.
			m_isLeafRotatedWithOrientation = isLeafRotatedWithOrientation;

			// The constructor never calls Properties.Set, so the defaults are not recorded as
			// assigned values by this code.
			m_alignment = c_defaultAlignment; // field affectation avoid any update of the caller of the Alignment property
			// An empty stored anchor point is what lets the AnchorPoint getter fall back to
			// AnchorPointPreferredLocation through Properties.Get.
			m_anchorPoint = System.Drawing.PointF.Empty;
			m_target = c_defaultTarget;
		}

		internal bool IsLeafRotatedWithOrientation
		{
			get { return m_isLeafRotatedWithOrientation; }
		}

		[System.ComponentModel.DefaultValue(c_defaultAlignment)]
		[Designer.EldevexCategory(Designer.EldevexCategoryType.Layout)]
		[System.ComponentModel.NotifyParentProperty(true)]
		[Designer.EldevexDescription("LayoutAttributes.Alignment")]
		public
		ContentAlignment Alignment
		{
			get { return m_alignment; }
			set
			{
				// Validation runs before anything is stored, so a rejected value leaves both the
				// field and the property manager unchanged.
				AutoEnum.ValidateContentAlignment(value);
				// Properties.Set returns the value it records, which keeps the field and the
				// manager's set flag in step; the gauge is invalidated afterwards so the redraw
				// sees the new value.
				m_alignment = Properties.Set(value, PropertyIndex.Alignment);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// The designer refreshes every property when Target changes, because the chosen target
		/// decides whether ComputeLocation uses AnchorPoint or Alignment.
		/// </summary>
		[System.ComponentModel.DefaultValue(c_defaultTarget)]
		[Designer.EldevexCategory(Designer.EldevexCategoryType.Layout)]
		[System.ComponentModel.NotifyParentProperty(true)]
		[Designer.EldevexDescription("LayoutAttributes.Target")]
		[System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)]
		public
		LayoutTarget Target
		{
			get { return m_target; }
			set
			{
				AutoEnum.ValidateLayoutTarget(value);
				// Target selects the branch in Aligner.ComputeLocation: AnchorPoint places the
				// element at the anchor point, and any other value docks it by Alignment.
				m_target = Properties.Set(value, PropertyIndex.Target);
				InvalidateGauge();
			}
		}

		[System.ComponentModel.Editor("DravoTec.Designer.Gauge.LocationEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		[Designer.EldevexCategory(Designer.EldevexCategoryType.Layout)]
		[System.ComponentModel.TypeConverter(typeof(Designer.PointFTypeConverter))]
		[Designer.EldevexDescription("LayoutAttributes.AnchorPoint")]
		[System.ComponentModel.NotifyParentProperty(true)]
		public
		System.Drawing.PointF AnchorPoint
		{
			get
			{
				// The preferred location is passed as a delegate, so it is read only if the
				// property manager asks for the fallback instead of the stored field.
				return Properties.Get(m_anchorPoint, PropertyIndex.AnchorPoint, () => AnchorPointPreferredLocation);
			}
			set
			{
				// Any point is accepted, including the origin; unlike the enum properties there is
				// no validation.
				m_anchorPoint = Properties.Set(value, PropertyIndex.AnchorPoint);
				InvalidateGauge();
			}
		}

		internal
		System.Drawing.PointF AnchorPointPreferredLocation { get; set; }

		internal
		bool ShouldSerializeAnchorPointPreferredLocation()
		{
			// The preferred location is persisted only when it differs from (0,0), so a preferred
			// location at exactly the origin is not serialized.
			return AnchorPointPreferredLocation != System.Drawing.PointF.Empty;
		}

		// IElement implementation
		BaseGauge IElement.RelatedGauge
		{ get { return m_parent.RelatedGauge; } }

		/// <summary>
		/// Interface calls and the private Repaint all end up in m_parent.InvalidateGauge, so the
		/// parent decides how a redraw is scheduled.
		/// </summary>
		void IElement.InvalidateGauge()
		{
			InvalidateGauge();
		}

		private void InvalidateGauge()
		{
			m_parent.InvalidateGauge();
		}

		private void Repaint()
		{
			InvalidateGauge();
		}

		// Interface DravoTec.WinForms.Gauge.Designer.Services.IGaugeServiceProviderContainer
		object DravoTec.WinForms.Gauge.Designer.Services.IGaugeServiceProviderContainer.GetProvider()
		{
			// The `as` cast yields null if the related gauge does not implement the container
			// interface, and the following GetProvider call then throws NullReferenceException.
			return (m_parent.RelatedGauge as DravoTec.WinForms.Gauge.Designer.Services.IGaugeServiceProviderContainer).GetProvider();
		}

		/// <summary>
		/// Each index must equal the position of the same name in PropertyNames, because the
		/// manager is built from that array.
		/// </summary>
		private static class PropertyIndex
		{
			public const int Alignment = 0;
			public const int Target = 1;
			public const int AnchorPoint = 2;
		}

		private static readonly string[] PropertyNames = new[] { "Alignment", "Target", "AnchorPoint", };
		private PropertyManager Properties = new PropertyManager(PropertyNames);

		#region IPropertyManagerContainer Members

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		/// <summary>
		/// This type has no nested property containers, so it saves only its own manager state at
		/// the given level and index and reports the manager's set and dirty flags.
		/// </summary>
		[System.CLSCompliant(false)]
		protected virtual void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		[System.CLSCompliant(false)]
		protected virtual void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Restores with the same level and index that ResolveNestedProperties used for
			// SaveState, so the two calls must stay paired.
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		protected virtual void ResetDirty()
		{
			Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			this.ResetDirty();
		}

		protected virtual void MakeSetDirty()
		{
			Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			this.MakeSetDirty();
		}

		#endregion

		#region IPersistable Members
		/// <summary>
		/// Explicit interface members forward to protected virtual methods so that derived types
		/// can override persistence.
		/// </summary>
		void IPersistable.Save(IPersistWriter writer)
		{
			this.Save(writer);
		}

		[System.CLSCompliant(false)]
		protected virtual void Save(IPersistWriter writer)
		{
			// The manager's own data is written before the property values, and Load calls
			// Properties.Load in the same position.
			Properties.Save(writer);

			var style = writer.Style;
			if (Properties.ShouldSerialize(writer, PropertyIndex.Alignment))
				writer.WriteEnum("Alignment", (ulong)this.m_alignment, typeof(ContentAlignment));
			if (Properties.ShouldSerialize(writer, PropertyIndex.Target))
				writer.WriteEnum("Target", (ulong)this.m_target, typeof(LayoutTarget));
			if (Properties.ShouldSerialize(writer, PropertyIndex.AnchorPoint))
				writer.Write("AnchorPoint", this.m_anchorPoint);
		}

		void IPersistable.Load(IPersistReader reader)
		{
			this.Load(reader);
		}

		[System.CLSCompliant(false)]
		protected virtual void Load(IPersistReader reader)
		{
			Properties.Load(reader);

			var style = reader.Style;
			// Without the Difference flag the stream is a full state, so any property that is not
			// read is reset to its default; in difference mode a missing property keeps its
			// current value.
			var deleteProperties = ((style & PersistableStyle.Difference) == PersistableStyle.None);
			// isSet is cleared after each property so that one property's result cannot suppress
			// the reset of the next.
			bool isSet = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Alignment))
			{
				// If the stream has no Alignment entry, isSet stays false and a full load falls
				// through to ResetAlignment, which restores MiddleCenter.
				var value = (ContentAlignment)reader.ReadEnum("Alignment", typeof(ContentAlignment), out isSet);
				if (isSet)
					this.m_alignment = Properties.Set(value, PropertyIndex.Alignment);
			}
			// When ShouldSerialize skips the read, isSet is still false, so a full load resets the
			// property in that case too.
			if (deleteProperties && !isSet) ResetAlignment();
			isSet = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.Target))
			{
				var value = (LayoutTarget)reader.ReadEnum("Target", typeof(LayoutTarget), out isSet);
				if (isSet)
					this.m_target = Properties.Set(value, PropertyIndex.Target);
			}
			if (deleteProperties && !isSet) ResetTarget();
			isSet = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.AnchorPoint))
			{
				var value = new System.Drawing.PointF();
				// Read fills value by reference and returns whether the entry was present; an
				// absent entry leaves value at (0,0) and is not stored.
				isSet = reader.Read("AnchorPoint", ref value);
				if (isSet)
					this.m_anchorPoint = Properties.Set(value, PropertyIndex.AnchorPoint);
			}
			if (deleteProperties && !isSet) ResetAnchorPoint();
		}
		#endregion

		#region Property Serializers/Resetters and Editor Invokers

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeAlignment()
		{
			// The WinForms designer finds ShouldSerializeX and ResetX by name, so these methods
			// must keep the exact property names.
			return Properties.IsSet(PropertyIndex.Alignment);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public
		void ResetAlignment()
		{
			// Reset returns the default it is given; it becomes the field, and the gauge is
			// redrawn.
			this.m_alignment = Properties.Reset(PropertyIndex.Alignment, c_defaultAlignment);
			Repaint();
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeTarget()
		{
			return Properties.IsSet(PropertyIndex.Target);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public
		void ResetTarget()
		{
			this.m_target = Properties.Reset(PropertyIndex.Target, c_defaultTarget);
			Repaint();
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeAnchorPoint()
		{
			return Properties.IsSet(PropertyIndex.AnchorPoint);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public
		void ResetAnchorPoint()
		{
			// Resets to (0,0), the same value the constructor stores, so AnchorPoint can again
			// fall back to the preferred location.
			this.m_anchorPoint = Properties.Reset(PropertyIndex.AnchorPoint, new System.Drawing.PointF());
			Repaint();
		}
		#endregion Property Serializers/Resetters and Editor Invokers

		/// <summary>
		/// These constants are also used by the DefaultValue attributes, so the designer default
		/// and the reset value stay the same.
		/// </summary>
		private const ContentAlignment c_defaultAlignment = ContentAlignment.MiddleCenter;
		private const LayoutTarget c_defaultTarget = LayoutTarget.Border;

		private readonly bool m_isLeafRotatedWithOrientation;

		private readonly IHasLayout m_parent;
		private ContentAlignment m_alignment;
		private PointF m_anchorPoint;
		private LayoutTarget m_target;
		internal bool m_anchorPointIsSet;
	}

	#region Offset
	/// <summary>
	/// Computes how far a box of the given size is shifted from a reference point for a horizontal
	/// and a vertical alignment. The horizontal shift is zero or negative and the vertical shift is
	/// zero or positive.
	/// </summary>
	class Offseter
	{
		public Offseter(System.Drawing.StringAlignment hAlignment, System.Drawing.StringAlignment vAlignment, System.Drawing.SizeF size)
		{
			m_hAlignment = hAlignment;
			m_vAlignment = vAlignment;
			m_size = size;
		}
		public System.Drawing.PointF Offset
		{
			get
			{
				return new System.Drawing.PointF(this.HorizontalOffset, this.VerticalOffset);
			}
		}

		public float HorizontalOffset
		{
			get
			{
				// With a width of 40: Near gives 0, Center gives -20 and Far gives -40.
				float offset = 0;

				switch (m_hAlignment)
				{
					case StringAlignment.Far:
						offset -= m_size.Width;
						break;
					case StringAlignment.Center:
						offset -= m_size.Width / 2.0F;
						break;
					case StringAlignment.Near:
						break;

					default:
						// StringAlignment has only Near, Center and Far, so this is reached only
						// by an out-of-range cast; the offset then stays 0 unless the assertion
						// stops execution.
						Assert.Unreachable();
						break;
				}

				return offset;
			}
		}

		public float VerticalOffset
		{
			get
			{
				// With a height of 10: Near gives 0, Center gives +5 and Far gives +10, the
				// opposite sign from the horizontal offset.
				float offset = 0f;

				switch (m_vAlignment)
				{
					case StringAlignment.Far:
						offset = m_size.Height;
						break;
					case StringAlignment.Center:
						offset = m_size.Height / 2.0f;
						break;
					case StringAlignment.Near:
						offset = 0f;
						break;
					default:
						Assert.Unreachable();
						break;
				}

				return offset;
			}
		}

		private StringAlignment m_hAlignment;
		private StringAlignment m_vAlignment;
		private System.Drawing.SizeF m_size;
	}
	#endregion

	#region Aligning
	/// <summary>
	/// Places an element of a given size around a center point, using the element's layout settings
	/// and the orientation of the gauge it belongs to.
	/// </summary>
	class Aligner
	{

		private readonly System.Drawing.SizeF m_size;
		private readonly System.Drawing.PointF m_center;
		private readonly IHasLayout m_anchorable;
		/// <summary>
		/// m_dock is used only while m_useOverridenDocking is true, which only OverrideDocking
		/// sets.
		/// </summary>
		private ContentAlignment m_dock;
		private bool m_useOverridenDocking;

		public Aligner(IHasLayout anchorable, System.Drawing.SizeF size, System.Drawing.PointF center)
		{
			m_size = size;
			m_center = center;
			m_anchorable = anchorable;
			m_useOverridenDocking = false;

		}

		/// <summary>
		/// Once called, ComputeLocation ignores Layout.Target and Layout.Alignment for the anchor
		/// part, but HorizontalAlignment and VerticalAlignment still come from Layout.Alignment.
		/// Call it before ComputeLocation.
		/// </summary>
		public void OverrideDocking(ContentAlignment dock)
		{
			m_dock = dock;
			m_useOverridenDocking = true;
		}
		public PointF Center
		{
			get
			{
				return m_center;
			}
		}

		public System.Drawing.SizeF Size
		{
			get
			{
				return m_size;
			}
		}

		public static System.Drawing.StringAlignment GetHorizontalAlignment(System.Drawing.ContentAlignment alignment, Orientation orientation)
		{
			// On a vertical gauge the alignment is rotated by AdjustDocking and resolved as
			// horizontal, so the recursion stops after one step; for example, TopLeft becomes
			// TopRight and yields Far.
			if (orientation == Orientation.Vertical)
			{
				return GetHorizontalAlignment(AdjustDocking(alignment, orientation), Orientation.Horizontal);
			}

			var alignmentResult = default(System.Drawing.StringAlignment);

			switch (alignment)
			{
				case System.Drawing.ContentAlignment.TopLeft:
				case System.Drawing.ContentAlignment.MiddleLeft:
				case System.Drawing.ContentAlignment.BottomLeft:
				// Values outside the nine alignments fall into the Near group here; on a vertical
				// gauge AdjustDocking has already thrown for such values.
				default:
					alignmentResult = System.Drawing.StringAlignment.Near;
					break;
				case System.Drawing.ContentAlignment.TopCenter:
				case System.Drawing.ContentAlignment.MiddleCenter:
				case System.Drawing.ContentAlignment.BottomCenter:
					alignmentResult = System.Drawing.StringAlignment.Center;
					break;
				case System.Drawing.ContentAlignment.TopRight:
				case System.Drawing.ContentAlignment.MiddleRight:
				case System.Drawing.ContentAlignment.BottomRight:
					alignmentResult = System.Drawing.StringAlignment.Far;
					break;
			}

			return alignmentResult;
		}
		public StringAlignment HorizontalAlignment
		{
			// Layout and orientation are read on every access, so later changes to either are
			// reflected without rebuilding the Aligner.
			get { return GetHorizontalAlignment(m_anchorable.Layout.Alignment, m_anchorable.RelatedGauge.RenderingSystem.Orientation); }
		}
		public static StringAlignment GetVerticalAlignment(ContentAlignment alignment, Orientation orientation)
		{
			if (orientation == Orientation.Vertical)
			{
				// On a vertical gauge, TopCenter becomes MiddleRight, which gives Center.
				return GetVerticalAlignment(AdjustDocking(alignment, orientation), Orientation.Horizontal);
			}

			var alignmentResult = default(System.Drawing.StringAlignment);

			switch (alignment)
			{
				case System.Drawing.ContentAlignment.TopLeft:
				case System.Drawing.ContentAlignment.TopCenter:
				case System.Drawing.ContentAlignment.TopRight:
				default:
					alignmentResult = System.Drawing.StringAlignment.Near;
					break;
				case System.Drawing.ContentAlignment.MiddleLeft:
				case System.Drawing.ContentAlignment.MiddleCenter:
				case System.Drawing.ContentAlignment.MiddleRight:
					alignmentResult = System.Drawing.StringAlignment.Center;
					break;
				case System.Drawing.ContentAlignment.BottomLeft:
				case System.Drawing.ContentAlignment.BottomCenter:
				case System.Drawing.ContentAlignment.BottomRight:
					alignmentResult = System.Drawing.StringAlignment.Far;
					break;
			}

			return alignmentResult;
		}
		public StringAlignment VerticalAlignment
		{
			get { return GetVerticalAlignment(m_anchorable.Layout.Alignment, m_anchorable.RelatedGauge.RenderingSystem.Orientation); }
		}

		/// <summary>
		/// Adds the horizontal shift to the center. For example, center.X 100, width 40 and Far
		/// give 60. ComputeLocation does not use this; it builds its own Offseter from a possibly
		/// swapped size.
		/// </summary>
		public float HorizontalOffset
		{
			get
			{
				float offset = 0;
				var alignment = this.HorizontalAlignment;

				switch (alignment)
				{
					case StringAlignment.Far:
						offset -= m_size.Width;
						break;
					case StringAlignment.Center:
						offset -= m_size.Width / 2.0F;
						break;
					case StringAlignment.Near:
						break;

					default:
						Assert.Unreachable();
						break;
				}

				return m_center.X + offset;
			}
		}

		/// <summary>
		/// For example, center.Y 50, height 10 and Center give 55.
		/// </summary>
		public float VerticalOffset
		{
			get
			{
				float offset = 0f;
				var alignment = this.VerticalAlignment;

				switch (alignment)
				{
					case StringAlignment.Far:
						System.Drawing.SizeF size = m_size;
						offset = size.Height;
						break;
					case StringAlignment.Center:
						offset = m_size.Height / 2.0f;
						break;
					case StringAlignment.Near:
						offset = 0f;
						break;
					default:
						Assert.Unreachable();
						break;
				}

				return m_center.Y + offset;
			}
		}

		public System.Drawing.PointF Offset
		{
			get
			{
				return new System.Drawing.PointF(this.HorizontalOffset, this.VerticalOffset);
			}
		}
		/// <summary>
		/// On a vertical gauge this turns the 3×3 alignment grid a quarter turn clockwise. TopLeft
		/// goes to TopRight, TopRight to BottomRight, TopCenter to MiddleRight, and so on, while
		/// MiddleCenter stays put. On a horizontal gauge the value is returned unchanged.
		/// </summary>
		public static ContentAlignment AdjustDocking(ContentAlignment dock, Orientation orientation)
		{
			if (orientation == Orientation.Vertical)
			{
				switch (dock)
				{
					case System.Drawing.ContentAlignment.MiddleCenter:
						break;
					case System.Drawing.ContentAlignment.BottomRight:
						dock = System.Drawing.ContentAlignment.BottomLeft;
						break;
					case System.Drawing.ContentAlignment.MiddleRight:
						dock = System.Drawing.ContentAlignment.BottomCenter;
						break;
					case System.Drawing.ContentAlignment.TopRight:
						dock = System.Drawing.ContentAlignment.BottomRight;
						break;
					case System.Drawing.ContentAlignment.BottomCenter:
						dock = System.Drawing.ContentAlignment.MiddleLeft;
						break;
					case System.Drawing.ContentAlignment.TopCenter:
						dock = System.Drawing.ContentAlignment.MiddleRight;
						break;
					case System.Drawing.ContentAlignment.BottomLeft:
						dock = System.Drawing.ContentAlignment.TopLeft;
						break;
					case System.Drawing.ContentAlignment.MiddleLeft:
						dock = System.Drawing.ContentAlignment.TopCenter;
						break;
					case System.Drawing.ContentAlignment.TopLeft:
						dock = System.Drawing.ContentAlignment.TopRight;
						break;
					default:
						// Reached only on a vertical gauge, for values outside the nine single
						// alignments, such as combined flags.
						throw new NotImplementedException("Should not be called.");
				}
			}

			return dock;
		}
		/// <summary>
		/// The result is the sum of two parts. The first is the element's own alignment offset from
		/// m_center. The second is where the element is attached, either the transformed anchor
		/// point or a docking point on the user bounding box.
		/// </summary>
		public System.Drawing.PointF ComputeLocation()
		{
			PointF baseLocation;

			// An empty size skips the alignment offset, so the result is just the attachment
			// point.
			if (m_size == System.Drawing.SizeF.Empty)
				baseLocation = System.Drawing.PointF.Empty;
			else
			{
				System.Drawing.SizeF size;
				System.Drawing.PointF center;

				// Example: size 40×10 at center (0,0) on a vertical gauge with a rotated leaf
				// becomes size 10×40 at center (10,0).
				if (m_anchorable.RelatedGauge.RenderingSystem.Orientation == Orientation.Vertical && m_anchorable.Layout.IsLeafRotatedWithOrientation)
				{
					size = new System.Drawing.SizeF(m_size.Height, m_size.Width);
					// Rotate 90 degrees (example, for text written from top to bottom)
					center = new System.Drawing.PointF(m_center.X + m_size.Height, m_center.Y);
				}
				else // Normal 
				{
					size = m_size;
					center = m_center;
				}

				// Offseter takes the alignments derived from Layout.Alignment together with the
				// size that may have been swapped.
				Offseter offsetter = new Offseter(this.HorizontalAlignment, this.VerticalAlignment, size);
				baseLocation = new PointF(center.X + offsetter.HorizontalOffset, center.Y + offsetter.VerticalOffset);
			}

			var r = m_anchorable.RelatedGauge.RenderingSystem;

			// point relative to the center
			System.Drawing.PointF anchorPointLocation;
			// An overridden docking always wins over an anchor-point target.
			if (m_anchorable.Layout.Target == LayoutTarget.AnchorPoint && !m_useOverridenDocking)
			{
				var point = m_anchorable.Layout.AnchorPoint;

				if (m_anchorable.RelatedGauge.RenderingSystem.Orientation == Orientation.Vertical)
				{
					// On a vertical gauge, (x, y) becomes (W − y, x), where W is the physical
					// bounding box width. With W = 200, (30, 50) becomes (150, 30); the result is
					// then converted by the rendering system.
					point = new PointF(
						-point.Y + m_anchorable.RelatedGauge.RenderingSystem.PhysicalBoundingBox.Width,
						point.X);
				}

				anchorPointLocation = r.ToSystemPoint(point);
			}
			else
			{
				System.Drawing.ContentAlignment docking = m_useOverridenDocking ? m_dock : m_anchorable.Layout.Alignment;

				// The docking is rotated for vertical gauges, so the switches below always see the
				// horizontal meaning.
				docking = AdjustDocking(docking, m_anchorable.RelatedGauge.RenderingSystem.Orientation);

				// Half of the user box's width and height give the distance from its center to
				// each edge.
				var size = r.UserBoundingBox.Size;
				var center = r.UserCenter;

				float x = 0;
				float y = 0;

				// Updates new horizontal location.
				switch (docking)
				{
					case System.Drawing.ContentAlignment.TopLeft:
					case System.Drawing.ContentAlignment.MiddleLeft:
					case System.Drawing.ContentAlignment.BottomLeft:
						// With a user box 200 wide, the Left positions give x = −100, Center gives
						// 0 and Right gives +100.
						x = -size.Width / 2.0f;
						break;
					case System.Drawing.ContentAlignment.TopCenter:
					case System.Drawing.ContentAlignment.MiddleCenter:
					case System.Drawing.ContentAlignment.BottomCenter:
						x = 0;
						break;
					case System.Drawing.ContentAlignment.TopRight:
					case System.Drawing.ContentAlignment.MiddleRight:
					case System.Drawing.ContentAlignment.BottomRight:
						x = size.Width / 2.0f;
						break;
				}

				switch (docking)
				{
					case System.Drawing.ContentAlignment.TopLeft:
					case System.Drawing.ContentAlignment.TopCenter:
					case System.Drawing.ContentAlignment.TopRight:
						// Top is +height/2 and Bottom is −height/2, so y increases upward here.
						// With a box 100 high, TopLeft gives (−100, 50).
						y = size.Height / 2.0f;
						break;
					case System.Drawing.ContentAlignment.MiddleLeft:
					case System.Drawing.ContentAlignment.MiddleCenter:
					case System.Drawing.ContentAlignment.MiddleRight:
						y = 0;
						break;
					case System.Drawing.ContentAlignment.BottomLeft:
					case System.Drawing.ContentAlignment.BottomCenter:
					case System.Drawing.ContentAlignment.BottomRight:
						y = -size.Height / 2.0f;
						break;
				}

				// On a horizontal gauge a docking value outside the nine alignments matches no
				// case and leaves (0,0).
				anchorPointLocation = new PointF(x, y);
			}
			// Adjustment to match exactly the anchor point.
			return new System.Drawing.PointF(baseLocation.X + anchorPointLocation.X, baseLocation.Y + anchorPointLocation.Y);
		}
	}
	#endregion
}
