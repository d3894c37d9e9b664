/*
 * Maps scale values to angles and back. GetCoordinate interpolates linearly from the applied start
 * angle across the applied sweep, and GetValue inverts that for hit tests. An
 * AppliedAnglesCalculator supplies the applied angles; it reads the scale's own StartAngle and
 * SweepAngle through a small adapter and is reset whenever they or the frame change. On a final
 * pass, PostUpdate shrinks the radius so visible tickmark and label boxes fit, then offsets the
 * root node by the pivot. The scale owns the strip collection and cap nodes in its tree. It
 * records set properties in a PropertyManager so that Save writes set values and a full Load
 * resets missing ones, with the base class and the cap nested one level deeper.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Internal;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.VectorialEngine;
using SysaVo.WinForms.Internal;
using SerializationExtenders=SysaVo.WinForms.Internal.SerializationExtenders;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// The circular scale. This can be one or none. If one the center of the gauge should be at the center of the scale. 
	/// If none the center of the gauge will be in the center of the LinearScale.
	/// </summary>
	public sealed class RadialScale : Scale, IPropertyManagerContainer
	{
		/// <summary>
		/// These defaults are shared by the DefaultValue attributes and the Reset methods; the
		/// two-argument constructor passes the same 225 and −270 as literals.
		/// </summary>
		private const float c_defaultStartAngle = 225f;
		private const float c_defaultSweepAngle = -270f;
		private const float c_defaultRadius = 0.9f;

		private float m_startAngle;
		private float m_sweepAngle;
		private PointF m_pivot;
		private float m_radius;
		private RadialStripCollection m_stripes;
		private RadialCap m_cap;

		/// <summary>
		/// Caches the applied angles; any change to StartAngle, SweepAngle or the frame must call
		/// ResetComputation, or drawing and hit tests use stale angles.
		/// </summary>
		private AppliedAnglesCalculator m_calculator;

		/// <summary>
		/// Defaults to a value range of 0 to 100.
		/// </summary>
		public RadialScale() : this(0, 100) {}
		public RadialScale(double min, double max) : this(min, max, 225, -270) {}
		public RadialScale(double min, double max, float startAngle, float sweepAngle) : base(min, max) 
		{
			// The calculator must exist before the angle setters run, because both setters call
			// m_calculator.ResetComputation.
			m_calculator = new AppliedAnglesCalculator(new ScaleAppliedAnglesInput(this));
			// The angles go through their setters, so they are reduced and recorded via
			// Properties.Set. The radius and pivot fields below are assigned directly.
			this.StartAngle = startAngle;
			this.SweepAngle = sweepAngle;
			m_radius = c_defaultRadius;
			m_pivot = PointF.Empty;
			m_stripes = new RadialStripCollection(this);
			// The strip node is inserted at index 0 of the root's items, ahead of every other
			// child; the cap node is appended at the end.
			m_stripes.RootNode.MarkForBeingUpdatedOnlyOnce();
			this.RootNode.Items.Insert(0, m_stripes.CollectionNode);
			m_cap = new RadialCap(this);
			this.RootNode.Items.Add(m_cap.RootNode);

			this.GraphicalBaseLayer.Add(m_stripes.CollectionNode);
		}

		/// <summary>
		/// Passes the scale's current angles to the calculator on every read, so the calculator
		/// never keeps its own copy of them.
		/// </summary>
		private class ScaleAppliedAnglesInput : IAppliedAnglesInput
		{
			private readonly RadialScale m_scale;

			public ScaleAppliedAnglesInput(RadialScale scale)
			{
				m_scale = scale;
			}

			float IAppliedAnglesInput.StartAngle
			{
				get { return m_scale.StartAngle; }
			}

			float IAppliedAnglesInput.SweepAngle
			{
				get { return m_scale.SweepAngle; }
			}

			RadialScale IAppliedAnglesInput.RelatedScale
			{
				get { return m_scale; }
			}
		}

		#region Pivot

		/// <summary>
		/// Gets or sets the pivot of the RadialScale in relative coordinates.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Editor("DravoTec.Designer.Gauge.LocationEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[TypeConverter(typeof(PointFTypeConverter))]
		[RefreshProperties(RefreshProperties.All)]
		[NotifyParentProperty(true)]
		[EldevexDescription("RadialScale.Pivot")]
		[EldevexCategory(EldevexCategoryType.Layout)]
		public PointF Pivot 
		{
			get 
			{
				return m_pivot;
			}
			set 
			{
				// The pivot is stored as given, without reduction or range checks, and it is
				// recorded as set.
				m_pivot = Properties.Set(value, PropertyIndex.Pivot);
				this.InvalidateGauge();
			}
		}

		/// <summary>
		/// The designer serializes this wrapper instead of the hidden Pivot; the setter goes back
		/// through Pivot, so the set flag and invalidation still happen.
		/// </summary>
		[Browsable(false)] 
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public GfxPointF SerializablePivot
		{
			get
			{
				return new GfxPointF(Pivot);
			}
			set
			{
				Pivot = (PointF)value;
			}
		}
		/// <summary>
		/// Indicates whether Pivot property should be serialized.
		/// </summary>
		/// <returns></returns>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public bool ShouldSerializeSerializablePivot()
		{
			// Follows Pivot's set flag, so the wrapper is written only when Pivot was assigned.
			return this.ShouldSerializePivot();
		}
		#endregion

		#region Tickmark/label bounding box hash key
		internal override float GetTickmarkHashKey(float coordinate)
		{
			// Coordinates that differ only by full turns or by less than 0.005 after reduction
			// share a key; for example, 45.001 and 45.004 both become 45.00.
			return (float)Math.Round(ShareUtils.ReduceAngle(coordinate),2);
		}
		#endregion

		#region Radius

		internal override void PostUpdate(ScalePostUpdateEventArgs e)
		{
			base.PostUpdate(e);
			// The radius is adjusted before the offset is applied; both happen only on a pass that
			// can be final, when the bounding boxes are complete.
			if (e.CanBeFinalPass)
			{
				this.AdjustRadius(e);
				RootNode.Offset = this.RelatedGauge.RenderingSystem.ToSystemPoint(Pivot);
			}
		}

		private bool NeedToComputeAppliedRadius()
		{
			// The radius is computed only when the pivot is at (0,0), the scale is visible and the
			// performance setting enables it; otherwise Radius is used as is.
			return Pivot == PointF.Empty && Visible && 
				(AssemblySettings.Current.PerformanceSettings & PerformanceSettings.AppliedRadius) != 0;
		}

		private void AdjustRadius(ScalePostUpdateEventArgs e)
		{
			// An invisible scale leaves RootNode.Size untouched.
			if (!Visible)
				return;

			float appliedRadius = this.CalculateAppliedRadius(e);

			RootNode.Size = appliedRadius;
		}

		private float CalculateAppliedRadius(ScalePostUpdateEventArgs e)
		{
			float appliedRadius;
			if (!NeedToComputeAppliedRadius())
				appliedRadius = Radius;
			else 
			{
				// Starting at −1 means that with no visible boxes the product below stays at or
				// under 1, so Radius is used.
				float maxAbsoluteCornerCoordinate = -1;
				foreach(LeafBoundingBox bbox in e.TickmarkAndLabelBoundingBoxes)
				{
					if (bbox.IsLeafVisible)
					{
                        float farCornerDistance = EngineUtils.FindFarCorner(PointF.Empty, bbox.Bounds);
						maxAbsoluteCornerCoordinate = Math.Max(farCornerDistance, maxAbsoluteCornerCoordinate);
					}
				}

				// Example: with Radius 0.9 and a farthest corner at 1.25, the product is 1.125, so
				// the applied radius becomes 0.8. A corner at 1.0 keeps 0.9. The applied radius
				// never exceeds Radius.
				if (maxAbsoluteCornerCoordinate * Radius <= 1)
					appliedRadius = Radius;
				else 
					appliedRadius = 1 / maxAbsoluteCornerCoordinate;
			}
			return appliedRadius;
		}

		/// <summary>
		/// Gets or sets the radius of the RadialScale in relative coordinates. <br />
		/// </summary>
		[Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[Percentage(0.2f, 1f, 2)]
		[DefaultValue(c_defaultRadius)]
		[NotifyParentProperty(true)]
		[EldevexDescription("RadialScale.Radius")]
		[EldevexCategory(EldevexCategoryType.Layout)]
		public float Radius 
		{
			get
			{
				return m_radius;
			}
			set
			{
				// Zero or negative values throw before the field changes. The Percentage attribute
				// limits only the designer editor, so the setter accepts any positive value.
				if ( value <= 0 )
					throw new ArgumentNullException("The radius should be greater than zero.");

				m_radius = Properties.Set(value, PropertyIndex.Radius);
				this.InvalidateGauge();
			}
		}
		#endregion

		#region CollectionProperties
		/// <summary>
		/// Gets the collection of <see cref="RadialStrip"/>s used by this scale.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[EldevexDescription("RadialScale.Stripes")]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		public RadialStripCollection Stripes 
		{
			get 
			{
				return m_stripes;
			}
		}

		/// <summary>
		/// Indicates whether Stripes property should be serialized.
		/// </summary>
		/// <returns></returns>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public bool ShouldSerializeStripes()
		{
			// The designer writes Stripes only when the collection has at least one strip.
			return Stripes.Count != 0;
		}
		#endregion

		#region StartAngle and SweepAngle

		protected override void OnFrameChanged(object sender, EventArgs e)
		{
			// The applied angles depend on the frame, so a frame change clears the cached results
			// and the next read recomputes them.
			m_calculator.ResetComputation();
		}

		/// <summary>
		/// Gets or sets the start angle of this RadialScale object in relative coordinates. <br />
		/// </summary>
		[Editor("DravoTec.Designer.Gauge.RadialScaleStartAngleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[TypeConverter(typeof(AppliedFloatTypeConverter))]
		[DefaultValue(c_defaultStartAngle)]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexDescription("RadialScale.StartAngle")]
		[EldevexCategory(EldevexCategoryType.Layout)]
		public float StartAngle
		{
			get
			{
				return m_startAngle;
			}
			set
			{
				// The stored value is the reduced angle, so reading StartAngle back can differ
				// from what was assigned.
				m_startAngle = Properties.Set(ShareUtils.ReduceAngle(value), PropertyIndex.StartAngle);

				InvalidateGauge();
				m_calculator.ResetComputation();
			}
		}

		/// <summary>
		/// Gets the apply start angle that is used for drawing and hit-tests.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public float AppliedStartAngle
		{
			get
			{
				// This is the value drawing and hit tests use; it can differ from StartAngle.
				return m_calculator.AppliedStartAngle;
			}
		}

		/// <summary>
		/// Gets or sets the sweep angle of this RadialScale object in relative coordinates. <br />
		/// </summary>
		[Editor("DravoTec.Designer.Gauge.RadialScaleSweepAngleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[TypeConverter(typeof(AppliedFloatTypeConverter))]
		[DefaultValue(c_defaultSweepAngle)]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexDescription("RadialScale.SweepAngle")]
		[EldevexCategory(EldevexCategoryType.Layout)]
		public float SweepAngle
		{
			get
			{
				return m_sweepAngle;
			}
			set
			{
				// The sweep is passed through ReduceSweepAngle, so its stored value can differ
				// from the assigned one.
				m_sweepAngle = Properties.Set(ShareUtils.ReduceSweepAngle(value), PropertyIndex.SweepAngle);

				m_calculator.ResetComputation();
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets the apply sweep angle that is used for drawing and hit-tests.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public float AppliedSweepAngle
		{
			get
			{
				return m_calculator.AppliedSweepAngle;
			}
		}
		#endregion

		#region Cap
		/// <summary>
		/// Gets the <see cref="RadialCap"/> of this scale.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[Description("RadialScale.Cap")]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		public RadialCap Cap 
		{
			get
			{
				return m_cap;
			}
		}
		#endregion

		internal override StripCollection GetStripes()
		{
			return Stripes;
		}

		internal override float GetCoordinate(double value)
		{
			float startAngle = m_calculator.AppliedStartAngle;
			float sweep = m_calculator.AppliedSweepAngle;

			// A zero value range or a zero sweep would divide by zero below, so every value maps
			// to the start angle instead.
			if (Min == Max || sweep == 0)
				return startAngle;

			value = GetValueInRange(value);
			
			// Values are first clamped by GetValueInRange. Example: with Min 0, Max 100, start 225
			// and sweep −270, the value 50 gives 225 − 135 = 90, and the value 100 gives −45
			// before reduction.
			double coordinateDouble = startAngle + (((value - Min) * sweep) / (Max - Min));
			return ShareUtils.ReduceAngle((float)coordinateDouble);
		}
		private void Repaint()
		{
			InvalidateGauge();
		}

		/// <summary>
		/// Determines whether we should draw the arc from <paramref name="from"/> to 
		/// <paramref name="to"/> clockwise or counter-clockwise. 
		/// </summary>
		/// <param name="from"></param>
		/// <param name="to"></param>
		/// <returns></returns>
		internal RadialOrientation GetOrientation(double from, double to)
		{
			float fromAngle = GetCoordinate(from);
			float toAngle = GetCoordinate(to);
			// The value halfway between from and to is mapped and its reduced offset from
			// fromAngle is compared with toAngle's. A smaller offset means the arc through the
			// midpoint runs in the positive angular direction, which is reported as Clockwise.
			double middle = Math.Min(from, to) + Math.Abs(to - from) / 2.0;
			float midAngle = GetCoordinate(middle);

			if (ShareUtils.ReduceAngle(midAngle - fromAngle) < ShareUtils.ReduceAngle(toAngle - fromAngle))
				return RadialOrientation.Clockwise;
			else 
				return RadialOrientation.CounterClockwise;
		}
		internal override double GetValue(float coordinate)
		{
			float s = m_calculator.AppliedStartAngle;
			float sweep = m_calculator.AppliedSweepAngle;
			// After reduction, the coordinate is moved a full turn to the side of the start angle
			// that the sweep points to, so the subtraction below has the sweep's sign.
			coordinate = ShareUtils.ReduceAngle(coordinate);
			
			// sometimes, picking gives a value slightly bigger/smaller
			// correct this
			if ( coordinate > s && sweep < 0 )
				coordinate -= 360;
			else if ( coordinate < s && sweep > 0 )
				coordinate += 360;
			
			// Example: with start 225, sweep −270 and range 0 to 100, the coordinate 90 gives (90
			// − 225) × 100 / −270 = 50, the inverse of GetCoordinate.
			double doubleVal = ((coordinate - s) * (Max - Min)) / sweep + Min;

            // Cross-checks that mapping the result back through GetCoordinate gives the reduced
            // coordinate.
            EngineUtils.AssertAreEqual(ShareUtils.ReduceAngle(coordinate), this.GetCoordinate(doubleVal), 3);

			// GetValueInRange changes only out-of-range values, so a difference means the angle
			// lies outside the sweep. The result then snaps to Min or Max depending on whether the
			// start angle or the angle of Max is closer.
			if ( doubleVal != GetValueInRange(doubleVal) )
			{
				float maxAngle = this.GetCoordinate(Max);
				return ( GaugeUtils.GetClosestAngle(s, maxAngle, coordinate) == s ) ? Min : Max;
			}
			return doubleVal;
		}

		internal override double GetValue(PointF pt, Customization.IndicatorSubHitTests hitZone)
		{
			float angle = ShareUtils.GetAngle(pt);
			//We need param point to be converted to double-pointer indicator dragging
			//so we need to offset our result to heel
			if(hitZone == Customization.IndicatorSubHitTests.IndicatorDraggableBottom)
			{
				// A half-turn flip makes a point on the bottom draggable part give the value in
				// the direction of the indicator's tip; GetValue reduces the angle again, so
				// results above 360 are fine.
				angle += 180;
			}
			return GetValue(angle);
		}

		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			base.rootNode_Update (sender, e);
			// This runs after the base update, so an invisible scale's cap loses its drawn items
			// every update.
			if(!Visible)
				this.Cap.RootNode.Items.Clear();
		}

		internal override IAutoStepConfiguration CreateAutoStepConfiguration()
		{
			return new RadialAutoStepConfiguration(this);
		}

		private sealed class RadialAutoStepConfiguration : IAutoStepConfiguration
		{
			private readonly RadialScale m_scale;

			public RadialAutoStepConfiguration(RadialScale scale)
			{
				m_scale = scale;
			}

			public float AvailablePhysicalRange
			{
				// The available range is the size of the applied sweep in degrees; a sweep of −270
				// gives 270.
				get { return (float)Math.Abs(m_scale.AppliedSweepAngle); }
			}

			public float MaximumPhysicalRangeWhenMediumTickmarksDisappear
			{
				get { return 20; }
			}

			public float MaxiumPhysicalRange
			{
				get { return 360; }
			}

			public int MaximumMajorTickmarkCount
			{
				get { return 15; }
			}
		}

		#region Properties manager management

        /// <summary>
        /// The order must match PropertyIndex, because the manager identifies properties by
        /// position.
        /// </summary>
        private static readonly string[] PropertyNames = new string[] {
                                                                          "Pivot",
                                                                          "Radius",
                                                                          "Stripes",
                                                                          "StartAngle",
                                                                          "SweepAngle",
                                                                          "Cap",
                                                                      };

        private static class PropertyIndex
        {
            public const int Pivot = 0;
            public const int Radius = 1;
            public const int Stripes = 2;
            public const int StartAngle = 3;
            public const int SweepAngle = 4;
            public const int Cap = 5;
        }

		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(PropertyNames, new int[] { PropertyIndex.Stripes, PropertyIndex.Cap });

		private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			// Only the cap has a nested property manager; it is registered under the Cap index.
			SysaVo.WinForms.Internal.PropertyManager.ContainerCollection managers = 
				new SysaVo.WinForms.Internal.PropertyManager.ContainerCollection(1);

			managers.Add(m_cap, PropertyIndex.Cap);
			return managers;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// The order is this scale's state at the given level, then the base class at level+1
			// index 0, then the cap at level+1 index 1. RestorePropertyManagers must read them
			// back in that same order.
			Properties.SaveState(savedPropertyManagers, level, index);

			base.ResolveNestedProperties(savedPropertyManagers, level+1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Mirrors ResolveNestedProperties level for level and index for index.
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			base.RestorePropertyManagers(savedPropertyManagers, level+1, 0, reverseOperations);
			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations);
		}

		protected override void ResetDirty()
		{
			// The base class is reset first, then the nested cap through the container collection,
			// which also receives this scale's own manager.
			base.ResetDirty();
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}
		#endregion

		#region Serialization
		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// The base class is written first and the Properties data next, then this scale's
			// values; Load reads them in the same order.
			base.Save(writer);

			Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.Pivot))
			{
				SerializationExtenders.Write(writer, "Pivot", m_pivot);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.Radius))
			{
				writer.Write("Radius", m_radius);
			}
			// Stripes and Cap are written without a ShouldSerialize check, so they are offered to
			// the writer on every save.
			writer.WriteCollection("Stripes", m_stripes, typeof(RadialStripCollection), null);
			if (Properties.ShouldSerialize(writer, PropertyIndex.StartAngle))
			{
				writer.Write("StartAngle", m_startAngle);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.SweepAngle))
			{
				writer.Write("SweepAngle", m_sweepAngle);
			}
			writer.WriteObject("Cap", m_cap, typeof(RadialCap));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);

			IPersistBase info = reader;
			// When the Load style bit is clear, every property that is not read is reset to its
			// default and the strips are cleared.
			bool wasReadForDifferentialLoad = (info.Style & PersistableStyle.Load) == 0;
			bool hasBeenLoaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Pivot))
			{
				PointF pivot = default(PointF);
				hasBeenLoaded = SerializationExtenders.Read(reader, "Pivot", ref pivot);
				if (hasBeenLoaded)
				{
					m_pivot = Properties.Set(pivot, PropertyIndex.Pivot);
				}
			}
			if (wasReadForDifferentialLoad && !hasBeenLoaded)
				ResetPivot();
			// The flag is cleared after each property, so one property's load result does not
			// suppress the next property's reset.
			hasBeenLoaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Radius))
			{
				float radius = 0;
				hasBeenLoaded = reader.Read("Radius", ref radius);
				if (hasBeenLoaded)
				{
					m_radius = Properties.Set(radius, PropertyIndex.Radius);
				}
			}
			if (wasReadForDifferentialLoad && !hasBeenLoaded)
				ResetRadius();
			hasBeenLoaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Stripes))
			{
				// The existing collection is passed to ReadCollection, and the field takes
				// whatever it returns only when the entry was present.
				RadialStripCollection stripes = (RadialStripCollection)reader.ReadCollection("Stripes", m_stripes, typeof(RadialStripCollection), null, out hasBeenLoaded);
				if (hasBeenLoaded)
				{
					m_stripes = stripes;
				}
			}
			if (wasReadForDifferentialLoad && !hasBeenLoaded)
				m_stripes.Clear();
			hasBeenLoaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.StartAngle))
			{
				float startAngle = 0;
				hasBeenLoaded = reader.Read("StartAngle", ref startAngle);
				if (hasBeenLoaded)
				{
					// Loaded angles are reduced the same way the public setters reduce them.
					m_startAngle = Properties.Set(ShareUtils.ReduceAngle(startAngle), PropertyIndex.StartAngle);
				}
			}
			if (wasReadForDifferentialLoad && !hasBeenLoaded)
				ResetStartAngle();
			hasBeenLoaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.SweepAngle))
			{
				float sweepAngle = 0;
				hasBeenLoaded = reader.Read("SweepAngle", ref sweepAngle);
				if (hasBeenLoaded)
				{
					// Loaded sweeps are reduced the same way SweepAngle's setter reduces them.
					m_sweepAngle = Properties.Set(ShareUtils.ReduceSweepAngle(sweepAngle), PropertyIndex.SweepAngle);
				}
			}
			if (wasReadForDifferentialLoad && !hasBeenLoaded)
				ResetSweepAngle();
			// This runs after both angles are loaded or reset, so the calculator recomputes from
			// their final values; the Reset methods do not reset it themselves.
			m_calculator.ResetComputation();
			hasBeenLoaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Cap))
			{
				// Unlike the other properties, a missing Cap is never reset.
				RadialCap cap = (RadialCap)reader.ReadObject("Cap", m_cap, typeof(RadialCap), out hasBeenLoaded);
				if (hasBeenLoaded)
				{
					m_cap = cap;
				}
			}
		}
		#endregion

		#region Properties

		/// <summary>
		/// Indicates whether Pivot property should be serialized.
		/// </summary>
		/// <returns></returns>
		[Obfuscation(Exclude=true)]
		private bool ShouldSerializePivot() { return Properties.IsSet(RadialScale.PropertyIndex.Pivot); }
		/// <summary>
		/// Resets Pivot property to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetPivot() 
		{ 
			// Resetting to (0,0) makes the scale eligible again for the computed applied radius in
			// NeedToComputeAppliedRadius.
			m_pivot = Properties.Reset<PointF>(RadialScale.PropertyIndex.Pivot, default(PointF));
			Repaint(); 
		}
		/// <summary>
		/// Indicates whether Radius property should be serialized.
		/// </summary>
		/// <returns></returns>
		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeRadius() { return Properties.IsSet(RadialScale.PropertyIndex.Radius); }
		/// <summary>
		/// Resets Radius property to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetRadius() 
		{ 
			// Restores 0.9, the value the constructor assigns.
			m_radius = Properties.Reset<float>(RadialScale.PropertyIndex.Radius, c_defaultRadius);
			Repaint(); 
		}
		/// <summary>
		/// Indicates whether StartAngle property should be serialized.
		/// </summary>
		/// <returns></returns>
		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeStartAngle() { return Properties.IsSet(RadialScale.PropertyIndex.StartAngle); }
		/// <summary>
		/// Resets StartAngle property to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetStartAngle() 
		{ 
			// This does not reset the angle calculator; Load resets it after both angles are
			// handled.
			m_startAngle = Properties.Reset<float>(RadialScale.PropertyIndex.StartAngle, c_defaultStartAngle);
			Repaint(); 
		}
		/// <summary>
		/// Indicates whether SweepAngle property should be serialized.
		/// </summary>
		/// <returns></returns>
		[Obfuscation(Exclude=true)]
		private bool ShouldSerializeSweepAngle() { return Properties.IsSet(RadialScale.PropertyIndex.SweepAngle); }
		/// <summary>
		/// Resets SweepAngle property to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSweepAngle() 
		{ 
			m_sweepAngle = Properties.Reset<float>(RadialScale.PropertyIndex.SweepAngle, c_defaultSweepAngle);
			Repaint(); 
		}
		#endregion
	}
}
