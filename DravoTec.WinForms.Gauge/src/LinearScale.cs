/*
 * LinearScale maps values linearly along a horizontal bar whose length is Size times the width of
 * the rendering system's user bounding box, and Inverted flips the direction. After each update
 * pass, PostUpdate shrinks label fonts and shifts the end labels so that labels fit inside the
 * docked user box. On a pass that can be final, it also hides labels that still overflow and
 * places the root node through Aligner. With an anchor-point layout, the root node is placed in
 * rootNode_Update instead. Inverted, FillerVolume, Size, Stripes and Layout are tracked by a
 * PropertyManager, which decides what Save and Load write and read.
 */
namespace DravoTec.WinForms.Gauge
{
	using System;
	using System.Drawing;
	using System.ComponentModel;
	using System.Drawing.Design;
	using SysaVo.WinForms.Internal;
	using Primitives;
	using Designer;
	using Designer.Services;
	using Tree;
	using Labeling;
	using HitDetection;
	using VectorialEngine;
	using Customization;

	/// <summary>
	/// This is the horizontal linear scale. 
	/// </summary>
	public sealed class LinearScale 
		: Scale,
		  IHasLayout, ISizeable, IInvertable
	{

		#region Inner classes
		/// <summary>
		/// Gives the auto-step computation lengths converted to system width by the gauge's
		/// rendering system. It reads the scale on every property access, so the results follow
		/// later changes to Size or to the bounding box.
		/// </summary>
		private sealed class LinearAutoStepConfiguration
			: IAutoStepConfiguration
		{
			#region Constants
			/// <summary>
			/// Number of major tickmarks allowed per unit of the user box's width-to-height ratio;
			/// see MaximumMajorTickmarkCount.
			/// </summary>
			private const float c_majorTickmarkCountSizeRatio = 3.75F;
			#endregion

			#region Private fields
			private readonly LinearScale m_scale;
			#endregion

			#region Constructors
			public LinearAutoStepConfiguration(LinearScale scale)
			{
				this.m_scale = scale;
			}
			#endregion

			#region IAutoStepConfiguration Membres
			public float AvailablePhysicalRange
			{
				get
				{
					// The usable range is the bar length in user units (AppliedSize) converted to
					// system width.
					return this.m_scale.RelatedGauge.RenderingSystem.ToSystemWidth(this.m_scale.AppliedSize);
				}
			}
			public float MaximumPhysicalRangeWhenMediumTickmarksDisappear
			{
				get
				{
					return 0.2F;
				}
			}
			public float MaxiumPhysicalRange
			{
				get
				{
					// One user unit converted to system width.
					return this.m_scale.RelatedGauge.RenderingSystem.ToSystemWidth(1);
				}
			}
			public int MaximumMajorTickmarkCount
			{
				get
				{
					SizeF userSizeF = this.m_scale.RelatedGauge.RenderingSystem.UserBoundingBox.Size;
					// For a user box 2 wide and 1 tall the ratio is 2, so 3.75 * 2 = 7.5, and the
					// int cast truncates that to 7 major tickmarks.
					float sizeRatio = userSizeF.Width / userSizeF.Height;
					float ret = c_majorTickmarkCountSizeRatio * sizeRatio;
					return (int) ret;
				}
			}
			#endregion
		}

		/// <summary>
		/// Slot numbers used with the PropertyManager. Each value must equal the position of the
		/// matching name in PropertyNames.
		/// </summary>
		private static class PropertyIndex
		{
			#region Public fields
			public const int Inverted = 0;
			public const int FillerVolume = 1;
			public const int Stripes = 2;
			public const int Size = 3;
			public const int Layout = 4;
			#endregion
		}
		#endregion

		#region  Fields
		/// <summary>
		/// The order must match PropertyIndex, because the manager pairs each name with its slot by
		/// position.
		/// </summary>
		private static readonly string[] PropertyNames = new string[] {
									"Inverted",
									"FillerVolume",
									"Stripes",
									"Size",
									"Layout"
								};
		/// <summary>
		/// Stripes and Layout, the two properties that hold objects rather than plain values, are
		/// also passed in a separate index list.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames , new int[] {
			PropertyIndex.Stripes,
			PropertyIndex.Layout
		});
		
		private LinearStripCollection m_stripes;
		private LayoutAttributes m_layout;

		private const float c_defaultSize = 0.8F;
		/// <summary>
		/// Bar length as a fraction of the user bounding box width; AppliedSize turns it into user
		/// units.
		/// </summary>
		private float m_size;

		private const float c_defaultFillerVolume = 1F;
		/// <summary>
		/// Thickness share of the scale bar. The setter accepts values from 0 to 1.
		/// </summary>
		private float m_fillerVolume;

		private const bool c_defaultInverted = false;
		private bool m_inverted;
		#endregion

		#region Constructors
		/// <summary>
		/// Initializes a new instance of the <see cref="LinearScale" />
		/// class with the range 0 to 100. 
		/// </summary>
		public LinearScale() : this(0, 100)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="LinearScale" />
		/// class with the specified range. 
		/// </summary>
		/// <param name="min">Lower bound.</param>
		/// <param name="max">Uppper bound.</param>
		public LinearScale(double min, double max) : base(min, max)
		{
			m_inverted = c_defaultInverted;
			m_size = c_defaultSize;
			m_fillerVolume = c_defaultFillerVolume;

			m_stripes =
				new LinearStripCollection(this);
			// The stripes node goes in at index 0 of the root node's items, ahead of any items
			// added later. It is also added to the graphical base layer.
			m_stripes.RootNode.MarkForBeingUpdatedOnlyOnce();
			RootNode.Items.Insert(0, m_stripes.CollectionNode);
			GraphicalBaseLayer.Add(m_stripes.CollectionNode);
		}
		#endregion

		/// <summary>
		/// Places the root node for every layout target except AnchorPoint, which rootNode_Update
		/// handles. Middle alignments align only the bar, with no offset, so labels do not move the
		/// vertical placement. Top and bottom alignments align the whole scale box, labels
		/// included. offsetY is minus the box's bottom edge: with Y = -0.3 and Height = 0.5,
		/// offsetY is -0.2. offsetX keeps the box's X for left alignments and is negated for right
		/// and center ones, so X = -0.05 becomes 0.05.
		/// </summary>
		private void AdjustLayout(ScalePostUpdateEventArgs e)
		{
			if(this.Layout.Target == LayoutTarget.AnchorPoint)
			{
				return;
			}


			RectangleF scaleBarBoundingBox = GetScaleBarBoundingBox();
			Aligner aligner;
			ContentAlignment alignment = GetAdjustedAlignment();
			switch(alignment)
			{
				case ContentAlignment.MiddleLeft:
				case ContentAlignment.MiddleCenter:
				case ContentAlignment.MiddleRight:
				{
					aligner = new Aligner(this, scaleBarBoundingBox.Size, PointF.Empty);
				}
					break;
				default:
				{
					RectangleF totalBoundingBox  = e.ScaleBoundingBoxes.ComputeTotalBoundingBox();
					float offsetX = totalBoundingBox.X;
					if(alignment == ContentAlignment.BottomRight ||
							alignment == ContentAlignment.TopRight)
					{
						offsetX *= -1;						
					}
					else if(alignment == ContentAlignment.TopCenter ||
							alignment == ContentAlignment.BottomCenter)
					{
						offsetX *= -1;						
					}

					float offsetY =  - (totalBoundingBox.Y + totalBoundingBox.Height);
					aligner = new Aligner(this, totalBoundingBox.Size, new PointF(offsetX, offsetY));
				}
					break;
			}

			RootNode.Offset = aligner.ComputeLocation();
		}

		/// <summary>
		/// The base update runs first. For an anchor-point layout, the offset is then recomputed on
		/// every update from the bar size alone, because AdjustLayout returns early for that
		/// target.
		/// </summary>
		internal override void rootNode_Update(Object sender, UpdateEventArgs e)
		{
			base.rootNode_Update(sender, e);
			if(this.Layout.Target == LayoutTarget.AnchorPoint)
			{
				RectangleF bounds = GetScaleBarBoundingBox();

				Aligner aligner = new Aligner(this, bounds.Size, PointF.Empty);
				RootNode.Offset = aligner.ComputeLocation();
			}
		}

		/// <summary>
		/// Combines Layout.Alignment with the rendering system's orientation. The layout code in
		/// this class uses this result rather than Layout.Alignment directly.
		/// </summary>
		private ContentAlignment GetAdjustedAlignment()
		{
			return Aligner.AdjustDocking(Layout.Alignment, RelatedGauge.RenderingSystem.Orientation);
		}

		/// <summary>
		/// Builds the user bounding box, with its own size, at the position that docking gives it
		/// in scale coordinates. Label containment is checked against this box.
		/// </summary>
		private RectangleF GetDockedUserBoundingBox(ScalePostUpdateEventArgs e)
		{
			return new RectangleF(GetUserBoundingBoxTranslation(e), e.UserBoundingBoxInScaleCoordinate.Size);
		}

		/// <summary>
		/// With an anchor point, the user box keeps its own position. Otherwise x aligns the box
		/// horizontally: left and right alignments match the left or right edge of the scale
		/// without labels, and center alignments center the box on the bar. For example, a bar at X
		/// = 0 and 0.8 wide in a user box 1 wide gives x = 0 - (1 - 0.8) / 2 = -0.1.
		/// </summary>
		private PointF GetUserBoundingBoxTranslation(ScalePostUpdateEventArgs e)
		{
			RectangleF userBox = e.UserBoundingBoxInScaleCoordinate;
			if(Layout.Target == LayoutTarget.AnchorPoint)
			{
				return new PointF(userBox.X, userBox.Y);
			}

			ContentAlignment alignment = GetAdjustedAlignment();
			RectangleF boundingBox = e.ScaleBoundingBoxes.ComputeTotalBoundingBox();
			RectangleF noLabelBoundingBox =	e.ScaleWithoutLabelBoundingBoxes.ComputeTotalBoundingBox();
			RectangleF scaleBarBoundingBox = GetScaleBarBoundingBox();

			float x = 0; 
			switch(alignment)
			{
				case ContentAlignment.BottomLeft:
				case ContentAlignment.MiddleLeft:
				case ContentAlignment.TopLeft:
				{
					x = noLabelBoundingBox.X;
				}
					break;
				case ContentAlignment.BottomCenter:
				case ContentAlignment.MiddleCenter:
				case ContentAlignment.TopCenter:
				{
					x = scaleBarBoundingBox.X - (userBox.Width - scaleBarBoundingBox.Width)/2;
				}
					break;
				case ContentAlignment.BottomRight:
				case ContentAlignment.MiddleRight:
				case ContentAlignment.TopRight:
				{
					x = noLabelBoundingBox.X - (userBox.Width - noLabelBoundingBox.Width);
				}
					break;
			}

			// Bottom alignments match the bottom edges of the full scale box, labels included.
			// Middle alignments center on the bar, and top alignments match the top edges. For
			// example, a box with Y = -0.4 and Height = 0.6 in a user box 1 tall gives y = -0.4 -
			// 0.4 = -0.8, so both bottoms sit at 0.2.
			float y = 0;
			switch(alignment)
			{
				case ContentAlignment.BottomLeft:
				case ContentAlignment.BottomCenter:
				case ContentAlignment.BottomRight:
				{
					y = boundingBox.Y  - (userBox.Height - boundingBox.Height);					

				}
					break;
				case ContentAlignment.MiddleLeft:
				case ContentAlignment.MiddleCenter:
				case ContentAlignment.MiddleRight:
				{
					y = scaleBarBoundingBox.Y - (userBox.Height - scaleBarBoundingBox.Height)/2;

				}
					break;
				case ContentAlignment.TopLeft:
				case ContentAlignment.TopCenter:
				case ContentAlignment.TopRight:
				{
					y = boundingBox.Y;					
				}
					break;
			}

			return new PointF(x, y);
		}

		/// <summary>
		/// The left-most label is treated as Near and the right-most as Far.
		/// </summary>
		private void ModifyExtremityLabelAlignment(ScalePostUpdateEventArgs e)
		{
			Tree.LeafBoundingBoxSet labelBoundingBoxSet = e.LabelBoundingBoxes;
			ModifyExtremityLabelAlignment(StringAlignment.Near, labelBoundingBoxSet.LeftMostBoundingBox, e);
			ModifyExtremityLabelAlignment(StringAlignment.Far, labelBoundingBoxSet.RightMostBoundingBox, e);
		}

		/// <summary>
		/// Returns when there is no such label, or when an offset was already set for that tickmark
		/// value, so that an earlier pass's offset is kept. Only overflow caused by width is
		/// corrected. The coefficient is the allowed width divided by the label width, and it is
		/// negated for the Far label. The 4-decimal rounding is used only for the threshold test,
		/// and the unrounded value is stored. For example, allowed width 0.06 over label width 0.2
		/// gives 0.3, which is applied, while 0.15 over 0.2 gives 0.75, which is not.
		/// </summary>
		private void ModifyExtremityLabelAlignment(StringAlignment alignment, LeafBoundingBox boundingBox, ScalePostUpdateEventArgs e)
		{
			if(boundingBox == null)
			{
				return;
			}

			LabelHitZoneTarget labelHitZoneTarget = (LabelHitZoneTarget) boundingBox.Target;

			if(e.TickmarkDentSet.IsHorizontalOffsetModified(labelHitZoneTarget.Value))
			{
				return;
			}

			RectangleF dockedUserBoundingBox = GetDockedUserBoundingBox(e);
			if(boundingBox != null && 
				!boundingBox.IsContained(dockedUserBoundingBox) && 
				boundingBox.IsNotContainedBecauseOfWidth(dockedUserBoundingBox))
			{
				RectangleF newMaxBoundingBox = boundingBox.GetMaxBoundingBoxCausingNoneContainment(dockedUserBoundingBox, SizeDimensionType.Width);
			
				float coefficient = newMaxBoundingBox.Width/boundingBox.Width;
				if(alignment == StringAlignment.Far)
				{
					coefficient *= -1;
				}

				double roundedCoefficient = Math.Round(coefficient, 4 );
				if(Math.Abs(roundedCoefficient) <= 0.5)
					{
					e.TickmarkDentSet.SetHorizontalOffset(labelHitZoneTarget.Value, coefficient);
				}
			}
		}

		/// <summary>
		/// Works in two passes. The first pass collects the base section of each visible label that
		/// lies outside the docked box beyond the tolerance. The second pass hides every visible
		/// label whose section was collected, so a single overflowing label hides all labels of its
		/// section. A section can be listed twice, but the inner loop stops at the first match.
		/// </summary>
		private void HideCollapsingLabelsWithBorder(ScalePostUpdateEventArgs e)
		{
			RectangleF scaleBoundingBox = GetDockedUserBoundingBox(e);
			LeafBoundingBoxSet labelBoundingBoxSet = e.LabelBoundingBoxes;
			
			System.Collections.ArrayList roomForLabelController = new System.Collections.ArrayList();
			foreach(LeafBoundingBox leafBoundingBox in labelBoundingBoxSet)
			{
				if(!leafBoundingBox.IsLeafVisible)
				{
					continue;
				}

				// The tolerance is given in percent by the assembly-wide settings.
				if(!leafBoundingBox.IsContained(scaleBoundingBox, AssemblySettings.Current.ToleranceWithBorderCollidingInPercent))
				{
					LabelHitZoneTarget labelHitZoneTarget = (LabelHitZoneTarget) leafBoundingBox.Target;
					roomForLabelController.Add(labelHitZoneTarget.LabeledObject.RelatedBaseSection);
				}
			}


			if(roomForLabelController.Count > 0)
			{
				foreach(LeafBoundingBox leafBoundingBox in labelBoundingBoxSet)
				{
					// The second loop skips hidden labels and keeps examining the ones after them.
					if(!leafBoundingBox.IsLeafVisible)
					{
						continue;
					}

					LabelHitZoneTarget labelHitZoneTarget = (LabelHitZoneTarget) leafBoundingBox.Target;
					foreach(BaseSection baseSection in roomForLabelController)
					{
						if(labelHitZoneTarget.LabeledObject.RelatedBaseSection == baseSection)
						{
							leafBoundingBox.HideLeaf();
							break;
						}
					}
				}
			}
		}


		/// <summary>
		/// Finds the smallest shrink factor over all visible labels that leave the docked box and
		/// applies it once, so every label is scaled by the same factor. Containment here is the
		/// plain RectangleF test, without the border tolerance.
		/// </summary>
		private void ReduceFontSizeToAvoidCollapsingLabelsWithBorder(ScalePostUpdateEventArgs e)
		{
			RectangleF scaleBoundingBox = GetDockedUserBoundingBox(e);
			LeafBoundingBoxSet labelBoundingBoxSet = e.LabelBoundingBoxes;
			TickmarkDentSet tickmarkDentSet = e.TickmarkDentSet;
			
			float minSizeFactor = 1F;
			foreach(LeafBoundingBox leafBoundingBox in labelBoundingBoxSet)
			{
				if(!leafBoundingBox.IsLeafVisible)
				{
					continue;
				}

				if(scaleBoundingBox.Contains(leafBoundingBox.Bounds))
				{
					continue;
				}

				LabelHitZoneTarget labelHitZoneTarget = (LabelHitZoneTarget) leafBoundingBox.Target;				
				SizeDimensionType sizeType = SizeDimensionType.None;
				// Inner labels are measured in both dimensions. The end labels are measured only
				// when their height overflows, because ModifyExtremityLabelAlignment deals with
				// their width.
				if(leafBoundingBox != labelBoundingBoxSet.LeftMostBoundingBox && leafBoundingBox != labelBoundingBoxSet.RightMostBoundingBox)
				{
					sizeType = SizeDimensionType.Both;
				}
				else
				{

					if(leafBoundingBox.IsNotContainedBecauseOfHeight(scaleBoundingBox))
					{
						sizeType = SizeDimensionType.Height;
					}
				}

				if(sizeType == SizeDimensionType.None)
				{
					continue;
				}

				RectangleF newMaxBoundingBox = leafBoundingBox.GetMaxBoundingBoxCausingNoneContainment(scaleBoundingBox, sizeType);

				float sizeFactor = 1F;
				float heightRatio = leafBoundingBox.GetHeightRatio(newMaxBoundingBox);
				float widthRatio = leafBoundingBox.GetWidthRatio(newMaxBoundingBox);
				switch(sizeType)
				{
					case SizeDimensionType.Height:
					{
						sizeFactor = heightRatio;
					}
						break;
					case SizeDimensionType.Width:
					{
						sizeFactor = widthRatio;
					}
						break;
					case SizeDimensionType.Both:
					{
						// A ratio of 0 is treated as no limit in that dimension, so the other
						// ratio is used. Ratios of 0.7 and 0.5 give 0.5, while 0.7 and 0 give 0.7.
						if(widthRatio == 0)
						{
							sizeFactor = heightRatio;
						}
						else if(heightRatio == 0)
						{
							sizeFactor = widthRatio;
						}
						else
						{
							sizeFactor = Math.Min(widthRatio, heightRatio);
						}
					}
						break;
				}

				// Factors of zero or less are ignored. Because the minimum starts at 1, fonts
				// never grow: factors of 0.8 and 0.6 multiply the font size by 0.6, and with no
				// overflow it is multiplied by 1.
				if(sizeFactor > 0)
				{
					minSizeFactor = Math.Min(minSizeFactor, sizeFactor);
				}
			}

			tickmarkDentSet.MultiplyFontSizeFactorBy(minSizeFactor);
		}

		/// <summary>
		/// Font reduction and end-label shifting are skipped on a pass where an auto-step
		/// computation mode changed. Hiding and placement happen only when the pass can be the
		/// final one.
		/// </summary>
		internal override void PostUpdate(ScalePostUpdateEventArgs e)
		{
			base.PostUpdate(e);
			if(!e.HasAnyMajorAutoStepComputationModeChanged)
			{
				ReduceFontSizeToAvoidCollapsingLabelsWithBorder(e);
				ModifyExtremityLabelAlignment(e);

			}

			if(e.CanBeFinalPass)
			{
				HideCollapsingLabelsWithBorder(e);
				AdjustLayout(e);
			}
		}

		internal override float GetTickmarkHashKey(float coordinate)
		{
			// Rounding to 5 decimals makes coordinates that differ only by float noise share a
			// key; for example, 0.1234567 becomes 0.12346.
			return (float) Math.Round(coordinate, 5);
		}

		/// <summary>
		/// Gets The default relative thickness (without 3DLook). 
		/// </summary>
		protected override float DefaultThickness
		{
			get { return 0.15F; }
		}

		/// <summary>
		/// Inverts the scale (values large -> small). 
		/// </summary>
		[
		EldevexDescription("LinearScale.Inverted"),
		EldevexCategory(EldevexCategoryType.Layout),
		DefaultValue(c_defaultInverted),
		NotifyParentProperty(true)
		]
		public bool Inverted
		{
			get
			{
				return this.m_inverted;
			}
			set
			{
				// Properties.Set returns the value to store and records the slot as set, which
				// Save and ShouldSerializeInverted rely on.
				this.m_inverted = Properties.Set<bool>(value, PropertyIndex.Inverted);
				InvalidateGauge();
			}
		}

		private void Repaint()
		{
			InvalidateGauge();
		}

		/// <summary>
		/// Gets or sets the filler fillerVolume (between 0.1 and 1). Filler volume is understood as the thickess of the scalebar. 
		/// </summary>
		[
		EldevexDescription("LinearScale.FillerVolume"),
		EldevexCategory(EldevexCategoryType.Layout),
		DefaultValue(c_defaultFillerVolume),
		Percentage(0.1F, 1F, 2),
		Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
		NotifyParentProperty(true)
		]
		public float FillerVolume
		{
			get
			{
				return this.m_fillerVolume;
			}
			set
			{
				// Both 0 and 1 are accepted.
				if(value < 0 || value > 1)
				{
					throw new ArgumentException("The margin should be between zero and one.");
				}

				this.m_fillerVolume = Properties.Set<float>(value, PropertyIndex.FillerVolume);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets the colored stripes. 
		/// </summary>
		[
		EldevexDescription("LinearScale.Stripes"),
		EldevexCategory(EldevexCategoryType.Behavior),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		NotifyParentProperty(true)
		]
		public LinearStripCollection Stripes
		{
			get { return this.m_stripes; }
		}

		/// <exclude/>
		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool ShouldSerializeStripes()
		{
			// The stripes are serialized only when the collection has at least one stripe.
			return Stripes.Count != 0;
		}

		/// <summary>
		/// Gets or sets the size (between 0.1 and 1). Size is understood as the length of the scale bar (without the filler).
		/// </summary>
		[
		EldevexDescription("LinearScale.Size"),
		EldevexCategory(EldevexCategoryType.Layout),
		DefaultValue(c_defaultSize),
		Percentage(0.1F, 1F, 1),
		Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
		NotifyParentProperty(true)
		]
		public float Size
		{
			get
			{
				return this.m_size;
			}
			set
			{
				// Any positive value is accepted, including values above 1.
				if(value <= 0)
				{
					throw new ArgumentException("The lenght should be greater than zero.");
				}

				this.m_size = Properties.Set<float>(value, PropertyIndex.Size);
				InvalidateGauge();
			}
		}

		private float AppliedSize
		{
			get
			{
				// For example, Size 0.8 with a user box 1.5 wide gives a bar 1.2 long.
				return Size * RelatedGauge.RenderingSystem.UserBoundingBox.Width;
			}
		}

		/// <summary>
		/// Gets the layout informations. 
		/// </summary>
		[
		EldevexDescription("LinearScale.Layout"),
		EldevexCategory(EldevexCategoryType.Layout),
		DesignerSerializationVisibility(DesignerSerializationVisibility.Content),
		NotifyParentProperty(true)
		]
		public LayoutAttributes Layout
		{
			get
			{
				// The layout is created on first read, so callers never get null from this getter.
				// Load can replace it through the private setter.
				if(m_layout == null)
				{
					m_layout = new LayoutAttributes(this, false);
				}
				return this.m_layout;
			}
			private set
			{
				this.m_layout = value;
			}
		}

		private RectangleF GetScaleBarBoundingBox()
		{
			// The bar runs from x = 0 to AppliedSize, with its bottom edge on y = 0 and its top at
			// -AppliedThickness.
			return new RectangleF(
				new PointF(0, -AppliedThickness),
				new SizeF(AppliedSize, AppliedThickness));
		}

		internal override StripCollection GetStripes()
		{
			return Stripes;
		}

		internal override float GetCoordinate(double value)
		{
			// An empty range maps every value to 0, which avoids a division by zero.
			if(Min == Max)
			{
				return 0;
			}

			value = GetValueInRange(value);

			// For Min 0, Max 100, AppliedSize 1.2 and value 25, the coordinate is 1.2 / 100 * 25 =
			// 0.3. When inverted it becomes 1.2 - 0.3 = 0.9.
			double ret = AppliedSize/(Max-Min) * (value - Min);
			if(Inverted)
			{
				ret = AppliedSize - ret;
			}
			return (float) ret;
		}

		/// <summary>
		/// This is the inverse of GetCoordinate: coordinate 0.3 on the scale above gives 25. The
		/// result is clamped to MinValue..MaxValue, and EngineUtils.AssertAreEqual compares
		/// coordinate with the value mapped back through GetCoordinate.
		/// </summary>
		internal override double GetValue(float coordinate)
		{
			if(Inverted)
			{
				coordinate = AppliedSize - coordinate;
			}

			double ret = (coordinate * (Max-Min))/ AppliedSize + Min;
			ret = Math.Max(MinValue, ret);
			ret = Math.Min(MaxValue, ret);
			EngineUtils.AssertAreEqual(coordinate, GetCoordinate(ret), 3);
			return ret;
		}

		internal override double GetValue(PointF pt, IndicatorSubHitTests hitZone)
		{
			// On a horizontal scale only X decides the value, and the hit zone is ignored.
			return GetValue(pt.X);
		}

		internal override IAutoStepConfiguration CreateAutoStepConfiguration()
		{
			return new LinearAutoStepConfiguration(this);
		}

		#region Design-time serialisation
		#region IPropertyManagerContainer Implementation
		/// <summary>
		/// Layout is the only nested property container, and it is registered under
		/// PropertyIndex.Layout.
		/// </summary>
		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers =
				new PropertyManager.ContainerCollection(1);
			containers.Add(this.Layout, PropertyIndex.Layout);
			return containers;
		}

		/// <summary>
		/// This object's own state is saved at the given level and index, the base class at level +
		/// 1 with index 0, and the nested containers at level + 1 with index 1.
		/// RestorePropertyManagers reads them back in the same order.
		/// </summary>
		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers,
							int level, int index,  bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);

			base.ResolveNestedProperties(savedPropertyManagers,
				level+1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			GetPropertyManagerContainers().ResolveNestedProperties(
				ref this.Properties,
				savedPropertyManagers,
				level+1, 1,  reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers,
							int level, int index, bool reverseOperations)
		{
			// Restores in the same order that ResolveNestedProperties saved.
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			
			base.RestorePropertyManagers(savedPropertyManagers,
				level+1, 0, reverseOperations);

			GetPropertyManagerContainers().RestorePropertyManagers(
				ref this.Properties,
				savedPropertyManagers,
				level+1, 1,  reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			
			GetPropertyManagerContainers().ResetDirty(ref this.Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();

			GetPropertyManagerContainers().MakeSetDirty(ref this.Properties);
		}
		#endregion

		#region IPersist Implementation
		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// The base class is saved first, and StorageDisabled stops after it. Inverted,
			// FillerVolume and Size are written only when their slots call for it, while Stripes
			// and Layout are handed to the writer every time.
			base.Save(writer);
			
			if (StorageDisabled)
			{
				return;
			}

			Properties.Save(writer);
			
			if(Properties.ShouldSerialize(writer, PropertyIndex.Inverted))
			{
				writer.Write("Inverted", m_inverted);
			}
			if(Properties.ShouldSerialize(writer, PropertyIndex.FillerVolume))
			{
				writer.Write("FillerVolume", m_fillerVolume);
			}

			writer.WriteCollection("Stripes", m_stripes, typeof(LinearStripCollection), null);
			if(Properties.ShouldSerialize(writer, PropertyIndex.Size))
			{
				writer.Write("Size", m_size);
			}

			writer.WriteObject("Layout", Layout, typeof(LayoutAttributes));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			if (StorageDisabled)
			{
				return;
			}
		
			Properties.Load(reader);
			// A clear low bit in reader.Style means that properties missing from the stream are
			// reset to their defaults.
			bool isLayoutEnabled = ((int) reader.Style & 1) == 0; 

			// The loaded flag is reused for each property and set back to false before each one.
			bool loaded = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.Inverted))
			{
				bool isInverted_ = false;
				loaded = reader.Read("Inverted",ref isInverted_);
				if (loaded)
				{
					m_inverted = Properties.Set<bool>(isInverted_, PropertyIndex.Inverted);
				}
			}

			if(isLayoutEnabled && !loaded)
			{
				ResetInverted();
			}

			loaded = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.FillerVolume))
			{
				float fillerVolume_ = 0;
				loaded = reader.Read("FillerVolume", ref fillerVolume_);
				if (loaded)
				{
					m_fillerVolume = Properties.Set<float>(fillerVolume_, PropertyIndex.FillerVolume);			
				}
			}

			if(isLayoutEnabled && !loaded)
			{
				ResetFillerVolume();
			}

			loaded = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.Stripes))
			{
				// A successful read can replace the stripe collection held in m_stripes.
				LinearStripCollection stripes_ = (LinearStripCollection) reader.ReadCollection("Stripes", m_stripes, typeof(LinearStripCollection), null, out loaded);
				if (loaded)
				{
					m_stripes = stripes_;			
				}
			}

			if(isLayoutEnabled && !loaded)
			{
				// When stripes are absent and resetting is on, the collection is emptied.
				m_stripes.Clear();
			}

			loaded = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.Size))
			{
				float size_ = 0;
				loaded = reader.Read("Size", ref size_);
				if (loaded)
				{
					m_size = Properties.Set<float>(size_, PropertyIndex.Size);			
				}
			}

			if(isLayoutEnabled && !loaded)
			{
				ResetSize();
			}

			loaded = false;
			// Unlike the other properties, Layout is not reset when it is missing from the stream.
			if(Properties.ShouldSerialize(reader, PropertyIndex.Layout))
			{
				LayoutAttributes layout_ = (LayoutAttributes) reader.ReadObject("Layout", Layout, typeof(LayoutAttributes), out loaded);
				if (loaded)
				{
					Layout = layout_;	
				}
			}
		}

#region API for property browser

		/// <summary>
		/// These ShouldSerialize and Reset pairs follow the naming pattern that the property
		/// browser finds by reflection. Each Reset restores the default through Properties and then
		/// repaints the gauge.
		/// </summary>
		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeInverted() { return Properties.IsSet(PropertyIndex.Inverted); }
		/// <exclude/>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetInverted() { m_inverted = Properties.Reset<bool>(PropertyIndex.Inverted, c_defaultInverted); Repaint(); }

		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeFillerVolume() { return Properties.IsSet(PropertyIndex.FillerVolume); }
		/// <exclude/>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFillerVolume() { m_fillerVolume = Properties.Reset<float>(PropertyIndex.FillerVolume, c_defaultFillerVolume); Repaint(); }

		[System.Reflection.Obfuscation(Exclude=true)]
		private bool ShouldSerializeSize() { return Properties.IsSet(PropertyIndex.Size); }
		/// <exclude/>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSize() { m_size = Properties.Reset<float>(PropertyIndex.Size, c_defaultSize); Repaint(); }
		#endregion
		#endregion
		#endregion
	}
}
