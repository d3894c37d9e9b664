using System.ComponentModel;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Determines the orientation, position, font and color of <c>BaseTickmark</c> and <see cref="Tickmark"/> <see cref="Label"/>s.
	/// </summary>
	/// <remarks>
	/// <para>Not all properties are relevant for both concrete indicators. </para>
	/// <para>E.g. the gauge displays the <see cref="Label"/> of the <see cref="BaseTickmark"/>s centered on the <see cref="Tickmark"/>s. </para>
	/// <para>For more information see help of the properties and concrete indicators. </para>
	/// <para>The <see cref="Color"/> property is not relevant for the <see cref="Tickmark"/> <see cref="Label"/>s, 
	/// since they set the <see cref="BaseTickmark"/>s color to there own color if set. </para>
	/// <para>Since not all properties are to be set by default the properties has to be set individually. </para>
	///	<para>This includes initializing the <see cref="LabelAttributes"/> object. First access to the properties in the <see cref="BaseTickmark"/> and the
	///	<see cref="Tickmark"/> indicators will initialize there individual <see cref="LabelAttributes"/> object.</para>
	/// </remarks>
	[System.ComponentModel.TypeConverter(typeof(ExpandableElementTypeConverter))]
	public sealed class LabelAttributes : BaseColorable, IViewable, IHasPosition, IHasGaugeFont
	{
		const LabelOrientation c_defaultOrientation = LabelOrientation.Horizontal;
		const Position c_defaultPosition = Position.Top;
		const float c_defaultPositionCustom = 0;

		readonly bool m_defaultVisible;

		LabelOrientation m_orientation;
		Position m_position;
		float m_positionCustom;
		GaugeFont m_font;
		ILabeledElement m_parent;

		static readonly string[] PropertyNames = new string[]
		{
			"Orientation",
			"Position",
			"PositionCustom",
			"Font"
		};
		static class PropertyIndex
		{
			public const int Orientation = 0;
			public const int Position = 1;
			public const int PositionCustom = 2;
			public const int Font = 3;
		}
		PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);
		internal LabelAttributes(ILabeledElement baseIndicator, bool defaultVisible)
		{
			m_parent = baseIndicator;
			m_defaultVisible = defaultVisible;
			
			m_orientation = c_defaultOrientation;
			m_position = c_defaultPosition;
			m_positionCustom = c_defaultPositionCustom;
		}
		internal ILabeledElement Parent {
			get { return m_parent; }
		}
		/// <summary>
		/// Only a Tickmark label with a TickmarkLink has a link; every other label inherits nothing
		/// and uses its own values.
		/// </summary>
		internal override IViewable ViewableLink {
			get {
				if (m_parent is Tickmark)
				{
					Tickmark tm = (Tickmark)m_parent;
					if (tm.TickmarkLink != null)
						return tm.TickmarkLink.Label;
				}
				return null;
			}
		}
		internal LabelAttributes LabelLink {
			get { return (LabelAttributes)ViewableLink; }
		}
		/// <summary>
		/// Color is taken from the section's tickmarks when they have a non-empty color, which wins
		/// over the linked tickmark's label color.
		/// </summary>
		internal override IColorable ColorableLink {
			get {
				if (m_parent is Tickmark)
				{
					Tickmark tm = (Tickmark)m_parent;
					if (tm.RelatedBaseSection.Tickmarks.Color != System.Drawing.Color.Empty)
					{
						return tm.RelatedBaseSection.Tickmarks;
					}
					if (tm.TickmarkLink != null)
						return tm.TickmarkLink.Label;
				}
				return null;
			}
		}

		protected internal override bool DefaultVisible
		{
			get { return m_defaultVisible; }
		}
		internal override BaseGauge RelatedGauge {
			get { return m_parent.RelatedGauge; }
		}
		/// <summary>
		/// Specifies the direction of the labels e.g. for text strings if the value <c>Horizontal</c> was selected, the text will be aligned horizontally.
		/// </summary>
		/// <remarks>
		/// <para>The direction is automatic by default which means that for arced gauges, such as <c>ArcRadial</c>, the text direction will be horizontal,
		/// and for linear gauges such as <c>BarVertical</c> the text direction will be vertical.</para>
		/// <para>The horizontal direction means that the label's text is horizontal, and vertical direction means that the text is 90° rotated
		/// where the see the start of the text is at the bottom.</para>
		/// </remarks>
		[DefaultValue(LabelOrientation.Horizontal)]
		[EldevexDescription("LabelAttributes.Orientation")]
		[System.ComponentModel.NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[TypeConverter(typeof(AutoLabelOrientationTypeConverter))]
		public LabelOrientation Orientation 
		{
			get {
				// A linked label reports the link's value until its own value is set explicitly;
				// setting it breaks the inheritance for this one property only.
				if (IsLinkedOrientation())
					return LabelLink.Orientation;
				else
					return m_orientation;
			}
			set {
				// Invalid values throw before any state changes, so the stored value and the set
				// flag stay untouched.
				AutoEnum.ValidateLabelOrientation(value);
				m_orientation = Properties.Set(value, PropertyIndex.Orientation);
				InvalidateGauge();
			}
		}
		[HiddenAPI]
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool IsLinkedOrientation()
		{
			return LabelLink != null && !Properties.IsSet(PropertyIndex.Orientation);
		}
		
		void Repaint()
		{
			InvalidateGauge();
		}
		/// <summary>
		/// Specifies the position of the BaseTickmark label relative to it.
		/// </summary>
		/// <remarks>
		/// <para>This property is automatic by default, which means that for arced gauges , such as ArcRadial, the tickmark label position will be inside, even if the BaseTickmark is outside. </para>
		/// <para>For linear gauges such as GaugeBarVertical, the BaseTickmark labels will be placed on the left hand of the actual gauge.For more details how the automatic position is set for each indicator refer to the specific indicator's help. </para>
		/// </remarks>
		[RefreshProperties(System.ComponentModel.RefreshProperties.All)]
		[DefaultValue(Position.Top)]
		[EldevexDescription("LabelAttributes.Position")]
		[System.ComponentModel.NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[TypeConverter(typeof(AutoPositionTypeConverter))]
		public Position Position 
		{
			get {
				if (IsLinkedPosition())
					return LabelLink.Position;
				else
					return m_position;
			}
			set {
				AutoEnum.ValidatePosition(value);
				m_position = Properties.Set(value, PropertyIndex.Position);
				InvalidateGauge();
			}
		}
		[HiddenAPI]
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool IsLinkedPosition()
		{
			return LabelLink != null && !Properties.IsSet(PropertyIndex.Position);
		}
		[SysaVo.WinForms.Internal.HiddenAPIAttribute]
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool IsLinkedPositionCustom()
		{
			return LabelLink != null && !Properties.IsSet(PropertyIndex.PositionCustom);
		}
		/// <summary>
		/// Define the position of the labels by positioning it along the horizontal axle of the gauge. The percentage value determines in which percentage the label is moved along the Width of the BaseGauge. The value are between -2 and 2. The default value is 0.
		/// </summary>
		/// <remarks>
		/// <para>The value 0 means that the label will be placed centered on the tickmark (strip).</para>
		/// <para>The value -1 means that the label will be placed on the border of the tickmark and outside the gauge, thus the size of the label will determine it's actual position.</para>
		/// <para>The value -2 means that the label will be placed as the value of -1 plus one time the size of the label in this direction.</para>
		/// <para>The value 1 means that the label will be placed on the other border of the tickmark and also outside the gauge.</para>
		/// <para>The value 2 means that the label will be placed as the value of 1 plus one time the size of the label in this direction.</para>
		/// <para>By values between 1 and -1 the label can be placed inside the gauge's bounds but towards the end of the gauge where the Tickmark is drawn.</para>
		/// <para>By values less than -2 and larger than 2 , the labels will be placed outside the bounds of the gauge.</para>
		/// <para>If the property <c>Position</c> is not set to any particulat value, the position determines towards which end of the ale the porperty is related. For instance, if position is <c>Left</c> the label will be placed towards the left end of the axle. The word <i>left</i> here is relative and logical and it is not relevant of the position is set to Right or Left.</para>
		/// </remarks>
		[System.ComponentModel.Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		[EldevexDescription("LabelAttributes.PositionCustom")]
		[Percentage(-2, 2)]
		[DefaultValue(c_defaultPositionCustom)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[System.ComponentModel.NotifyParentProperty(true)]
		[TypeConverter(typeof(AutoFloatTypeConverter))]
		public float PositionCustom 
		{
			get {
				if (IsLinkedPositionCustom())
					return LabelLink.PositionCustom;
				else
					return m_positionCustom;
			}
			set {
				// No range check is made here; the -2..2 range comes only from the Percentage
				// attribute in the designer.
				m_positionCustom = Properties.Set(value, PropertyIndex.PositionCustom);
				InvalidateGauge();
			}
		}
		/// <summary>
		/// Specifies the font of the labels.
		/// </summary>
		[EldevexDescription("LabelAttributes.Font")]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[System.ComponentModel.NotifyParentProperty(true)]
		[TypeConverter(typeof(AutoGaugeFontTypeConverter))]
		public GaugeFont Font 
		{
			// Fallback order: linked label, own font, gauge font, library default. Only the own
			// font is ever disposed here.
			get {
				if (IsLinkedFont())
					return LabelLink.Font;
				else if (m_font != null)
					return m_font;
				else if (m_parent.RelatedGauge != null)
					return m_parent.RelatedGauge.Font;
				else
					return GaugeFont.DefaultFont;
			}
			set {
				// The previous own font is disposed before replacing it, so a font assigned here
				// must not be shared and reused elsewhere afterward.
				if (m_font != null && !object.ReferenceEquals(m_font, value))
					m_font.Dispose();
				m_font = Properties.Set(value, PropertyIndex.Font);
				InvalidateGauge();
			}
		}
		[HiddenAPI]
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool IsLinkedFont()
		{
			return LabelLink != null && !Properties.IsSet(PropertyIndex.Font);
		}

		#region Extern Color
		/*
		 * extern color
		 */
		internal override PaletteMappingTarget PaletteTarget { get { return PaletteMappingTarget.Label; } }
		#endregion

		#region SaveLoad
		/// <summary>
		/// The font is the only nested property manager; it is registered with index 1 because
		/// index 0 is taken by the base class at the next level.
		/// </summary>
		PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection container = new PropertyManager.ContainerCollection(1);
			container.Add(m_font, PropertyIndex.Font);
			return container;
		}
			
		[System.CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This object's state is written at the given level and index, and nested ones at
			// level + 1; restore must read in the same order.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}
		[System.CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Order matches ResolveNestedProperties: own state, then base at index 0, then the
			// font container at index 1.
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
		[System.CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save (writer);

			bool dontSaveLabelAttributes = false;// by default, this option is false.
			if(dontSaveLabelAttributes)
				return;

			Properties.Save(writer);
			int style = (int)writer.Style;
			if (Properties.ShouldSerialize(writer, PropertyIndex.Orientation))
				writer.WriteEnum("Orientation", (ulong)m_orientation, typeof(LabelOrientation));
			if (Properties.ShouldSerialize(writer, PropertyIndex.Position))
				writer.WriteEnum("Position", (ulong)m_position, typeof(Position));
			if (Properties.ShouldSerialize(writer, PropertyIndex.PositionCustom))
				writer.Write("PositionCustom", m_positionCustom);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Font))
				writer.WriteObject("Font", m_font, typeof(GaugeFont));
		}
		[System.CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			bool dontSaveLabelAttributes = false;// by default, this option is false.
			if(dontSaveLabelAttributes)
				return;

			Properties.Load(reader);
			int style = (int)reader.Style;
			// Bit 0 of the style clear means differential loading: a property absent from the
			// stream is reset to its default instead of keeping its current value.
			bool serializeDifferential = ((style & 1) == 0);
			bool readAny = false;
			// Orientation
			if (Properties.ShouldSerialize(reader, PropertyIndex.Orientation))
			{
				LabelOrientation val = (LabelOrientation)(int)reader.ReadEnum("Orientation", typeof(LabelOrientation), out readAny);
				if (readAny)
				{
					m_orientation = Properties.Set(val, PropertyIndex.Orientation);
				}
			}
			if (serializeDifferential && !readAny)
			{
				ResetOrientation();
			}
			// Position
			readAny = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Position))
			{
				Position val = (Position)(int)reader.ReadEnum("Position", typeof(Position), out readAny);
				if (readAny)
				{
					m_position = Properties.Set(val, PropertyIndex.Position);
				}
			}
			if (serializeDifferential && !readAny)
			{
				ResetPosition();
			}
			// PositionCustom
			readAny = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.PositionCustom))
			{
				float val = 0;
				readAny = reader.Read("PositionCustom", ref val);
				if (readAny)
				{
					m_positionCustom = Properties.Set(val, PropertyIndex.PositionCustom);
				}
			}
			if (serializeDifferential && !readAny)
			{
				ResetPositionCustom();
			}
			// Font
			readAny = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Font))
			{
				// The current font is passed in so the reader can reuse it as the target object.
				GaugeFont val = (GaugeFont)reader.ReadObject("Font", m_font, typeof(GaugeFont), out readAny);
				if (readAny)
				{
					m_font = Properties.Set(val, PropertyIndex.Font);
				}
			}
			if (serializeDifferential && !readAny)
			{
				// Font has no constant default; resetting stores null so the getter falls back to
				// the link, the gauge or the default font.
				m_font = Properties.Reset<GaugeFont>(PropertyIndex.Font, null);
			}
		}
		#endregion


		#region ResetMethods
		// Orientation
		[System.Reflection.Obfuscation(Exclude = true)]
		bool ShouldSerializeOrientation()
		{ return Properties.IsSet(PropertyIndex.Orientation); }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetOrientation()
		{
			// Resetting clears the set flag, which lets a linked label inherit again, and repaints
			// the gauge.
			m_orientation = Properties.Reset<LabelOrientation>(PropertyIndex.Orientation, c_defaultOrientation);
			Repaint();
		}
		// Position
		[HiddenAPI()]
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public bool ShouldSerializePosition()
		{ return Properties.IsSet(PropertyIndex.Position); }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetPosition()
		{
			m_position = Properties.Reset<Position>(PropertyIndex.Position, c_defaultPosition);
			Repaint();
		}
		// PositionCustom
		[System.Reflection.Obfuscation(Exclude = true)]
		bool ShouldSerializePositionCustom()
		{ return Properties.IsSet(PropertyIndex.PositionCustom); }
		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetPositionCustom()
		{
			m_positionCustom = Properties.Reset<float>(PropertyIndex.PositionCustom, c_defaultPositionCustom);
			Repaint();
		}
		#endregion ResetMethods
		
	}
}
