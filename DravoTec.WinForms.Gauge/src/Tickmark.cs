using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using System.Security.Permissions;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// Represents the tickmarks that visually enhance a section on scales.
    /// Three types of tickmarks define a section (<see cref="TickmarkType" />): major, medium, and minor.
    /// Each type can control its visibility independently, choose among images to display, and have its unique appearance.
    /// </summary>
    [TypeConverter(typeof(ExpandableElementTypeConverter)),] //[type_converter]
    public sealed class Tickmark : BaseColorable, ILabeledElement, IGaugeServiceProviderContainer, ISizeable, IColorable, IViewable, IHasPosition
    {
        private const float c_defaultPositionCustom = 0f;
        private const Position c_defaultPosition = Position.Center;
        private const double c_defaultStep = -1f;

        #region Property indexes

        /// <summary>
        /// These indexes are used to look up PropertyNames, so each value must match the position
        /// of its name in that array.
        /// </summary>
        private static class PropertyIndex
        {
            public const int Size = 0;
            public const int PositionCustom = 1;
            public const int Position = 2;
            public const int Label = 3;
            public const int Step = 4;
            public const int TickmarkStyle = 5;
        }

        private static readonly string[] PropertyNames = new string[]
        {
            nameof(Size),
            nameof(PositionCustom),
            nameof(Position),
            nameof(Label),
            nameof(Step),
            nameof(TickmarkStyle),
        };

        #endregion

        /// <summary>
        /// Label and TickmarkStyle are passed as a separate list. They are also the two entries
        /// that Save writes without a ShouldSerialize check.
        /// </summary>
        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { PropertyIndex.Label, PropertyIndex.TickmarkStyle });

        private double m_step;
        private BaseSection m_baseSection;
        private TickmarkType m_tickmarkType;
        private TickmarkStyle m_tickmarkStyle;
        private float m_size;
        private Position m_position;
        private float m_positionCustom;
        private LabelAttributes m_label;

        internal Tickmark(TickmarkType tickmarkType, BaseSection baseSection)
        {
            m_tickmarkType = tickmarkType;
            m_baseSection = baseSection;

            m_tickmarkStyle = DefaultStyle;
            m_positionCustom = c_defaultPositionCustom;
            m_position = c_defaultPosition;
            m_size = DefaultSize;
            // A step of -1 marks automatic spacing. See IsAutoStep.
            m_step = c_defaultStep;
            ResetVisible();

            // The label is created last, with visibility that depends on the tickmark type. Only
            // major labels start visible.
            m_label = new LabelAttributes(this,
                                          GetDefaultLabelVisibility(tickmarkType));
        }

        #region Default visibility

        /// <summary>
        /// Only major tickmarks show their labels by default.
        /// </summary>
        private static bool GetDefaultLabelVisibility(TickmarkType tickmarkType)
        {
            switch (tickmarkType)
            {
                case TickmarkType.Major: return true;
            }
            return false;
        }

        /// <summary>
        /// Only major tickmarks are visible by default. Medium and minor tickmarks must be switched
        /// on explicitly.
        /// </summary>
        private static bool GetDefaultVisibility(TickmarkType tickmarkType)
        {
            switch (tickmarkType)
            {
                case TickmarkType.Major: return true;
            }
            return false;
        }

        /// <seealso cref="BaseColorable.DefaultVisible"/>
        protected internal override bool DefaultVisible
        {
            get
            {
                return GetDefaultVisibility(m_tickmarkType);
            }
        }

        #endregion Default visibility

        #region Links and Links to related objects

        /// <summary>
        /// Number formatting for labels comes from the section's tickmark collection, not from the
        /// tickmark itself.
        /// </summary>
        IHasFormat ILabeledElement.Formatter
        {
            get { return RelatedBaseSection.Tickmarks; }
        }

        internal override BaseGauge RelatedGauge
        {
            get { return m_baseSection.RelatedGauge; }
        }

        /// <summary>
        /// Obtains a reference to the related base section.
        /// </summary>
        /// <value>Reference to the base section.</value>
        internal BaseSection RelatedBaseSection
        {
            get { return m_baseSection; }
        }

        /// <summary>
        /// Obtains a reference to the related base section as that is part of the
        /// <see cref="DravoTec.WinForms.Gauge.Primitives.ILabeledElement" /> interface.
        /// </summary>
        /// <value>Reference to the base section.</value>
        BaseSection ILabeledElement.RelatedBaseSection
        {
            get { return this.RelatedBaseSection; }
        }

        /// <summary>
        /// Only a real Section that belongs to a scale inherits from a scale-level tickmark, and
        /// that tickmark has the same type as this one. For any other base section the link is
        /// null, and every property falls back to local values.
        /// </summary>
        internal override IViewable ViewableLink
        {
            get
            {
                return
                    ( (m_baseSection != null) &&
                        (m_baseSection.RelatedScale != null) &&
                        (m_baseSection as Section != null) )
                        ? m_baseSection.RelatedScale.Tickmarks.GetTickmark(Type)
                        : null;
            }
        }

        /// <summary>
        /// A colour set on the section's tickmark collection takes priority. When that colour is
        /// Color.Empty, the colour comes from the linked scale tickmark, if there is one.
        /// </summary>
        internal override IColorable ColorableLink
        {
            get
            {
                return
                    (m_baseSection.Tickmarks.Color != Color.Empty)
                        ? m_baseSection.Tickmarks as IColorable
                        : TickmarkLink;
            }
        }

        #endregion Links and Links to related objects

        #region Palette Customization

        /// <summary>
        /// Each tickmark rank maps to its own palette slot. Every type other than major and medium
        /// maps to the minor slot.
        /// </summary>
        internal override PaletteMappingTarget PaletteTarget
        {
            get
            {
                switch (m_tickmarkType)
                {
                    case TickmarkType.Major: return PaletteMappingTarget.MajorTickmark;
                    case TickmarkType.Medium: return PaletteMappingTarget.MediumTickmark;
                    default: return PaletteMappingTarget.MinorTickmark;
                }
            }
        }

        #endregion

        /// <summary>
        /// This is null whenever ViewableLink is null or is not a Tickmark. Every IsLinked check
        /// relies on that to decide whether it inherits.
        /// </summary>
        internal Tickmark TickmarkLink
        {
            get { return ViewableLink as Tickmark; }
        }

        #region General

		/// <exclude/>
		public 
        override string ToString()
        {
            // The display name comes from the tickmark type, for example "Major Tickmark".
            return String.Format("{0} Tickmark",
                                 AutoEnum.GetNameTickmarkType(Type));
        }

        internal TickmarkType Type
        {
            get { return m_tickmarkType; }
        }

        #endregion

        #region Layout

        /// <summary>
        /// Any layout change invalidates the whole gauge, because a tickmark's size or position can
        /// affect its neighbours and its labels.
        /// </summary>
        private void Repaint()
        {
            InvalidateGauge();
        }

        #region Size

        /// <summary>
        /// Gets or sets the size of the tickmark.
        /// The value is expressed in percentage of the area that belongs to this tickmark's type (such as "major", "medium", or "minor").
        /// </summary>
        /// <value>The size of the tickmark. The value should be greater than zero.</value>
        /// <remarks>
        /// The value of Size property represents the percentage of the width that is available for the tickmark and its (if any) label for the tickmark's type (<see cref="TickmarkType" />).</remarks>
        [TypeConverter(typeof(AutoFloatTypeConverter)),] //[type_convert]
        [NotifyParentProperty(true),] //[propagate_to_parent]
        [Percentage(1f, 5f),] //[minimum][maximum]
        [EldevexCategory(EldevexCategoryType.Layout),] //[extended_category]
        [EldevexDescription("TickMark.Size"),] //[extended_description]
        [Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
        public float Size
        {
            get
            {
                // When the size is neither linked nor set locally, the default for this tickmark
                // type is used rather than the stored field.
                if (!IsLinkedSize())
                    return Properties.IsSet(PropertyIndex.Size)
                        ? m_size
                        : DefaultSize;
                return TickmarkLink.Size;
            }
            set
            {
                // Zero is rejected as well as negative values, because size is a percentage of the
                // area for this tickmark type and must be positive.
                if (value <= 0F)
                {
                    throw new ArgumentException("The size should be greater than zero.");
                }
                else
                {
                    m_size = Properties.Set(value, PropertyIndex.Size);
                    InvalidateGauge();
                }
            }
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsLinkedSize()
        {
            // A property is inherited only while a link exists and no local value has been set.
            // Once a local value is assigned, the link no longer applies to that property.
            return TickmarkLink != null &&
                   !Properties.IsSet(PropertyIndex.Size);
        }

        /// <summary>
        /// Major and medium tickmarks default to 1.0 percent and minor tickmarks to 0.8.
        /// </summary>
        private float DefaultSize
        {
            get
            {
                switch (Type)
                {
                    case TickmarkType.Major: return 1.0F;
                    case TickmarkType.Medium: return 1.0F;
                    default: return 0.8F;
                }
            }
        }

        /// <summary>
        /// Major and medium tickmarks share one default image style, and minor tickmarks use
        /// another.
        /// </summary>
        private TickmarkStyle DefaultStyle
        {
            get
            {
                switch (Type)
                {
                    case TickmarkType.Major: return TickmarkStyle.Tickmark01_1;
                    case TickmarkType.Medium: return TickmarkStyle.Tickmark01_1;
                    default: return TickmarkStyle.Tickmark02_1;
                }
            }
        }

        #endregion

        #region Position Custom

        /// <summary>
        /// Gets or sets the custom position of the tickmark. Decides
        /// whether the tickmark should have a custom position
        /// </summary>
        /// <value>The custom position of the tickmark.</value>
        /// <remarks>
        /// The value is specified as a percentage. It should be negative or zero if you want the tickmark
        /// to point inside, and positive or zero if you want the tickmark to point outside. For a radial
        /// layout, the value is relative to the radius of the scale. For a linear layout, the value is
        /// relative to the height of the scale when the scale is vertical, and the width of the scale when
        /// the scale is horizontal. When a scale is vertical, the positive value is on the left side of
        /// the tickmark. On the other hand, when a scale is horizontal, the positive value is on the top
        /// of the tickmark.
        /// </remarks>
        [EldevexCategory(EldevexCategoryType.Layout),] //[extended_category]
        [Percentage(-2.0F, 2.0F, 2),] //[minimum][maximum]
        [TypeConverter(typeof(AutoFloatTypeConverter)),] //[type_convert]
        [NotifyParentProperty(true),] //[propagate_to_parent]
        [DefaultValue(c_defaultPositionCustom),] //[default]
        [EldevexDescription("TickMark.PositionCustom"),] //[extended_description]
        [Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
        public float PositionCustom
        {
            get
            {
                // A PositionCustom of 0 is the default. Negative values point inward and positive
                // values point outward, as a percentage of the scale dimension.
                if (!IsLinkedPositionCustom())
                    return m_positionCustom;
                return TickmarkLink.PositionCustom;
            }
            set
            {
                m_positionCustom = Properties.Set(value, PropertyIndex.PositionCustom);
                InvalidateGauge();
            }
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsLinkedPositionCustom()
        {
            return TickmarkLink != null &&
                   !Properties.IsSet(PropertyIndex.PositionCustom);
        }

        #endregion

        #region Position

        /// <summary>
        /// Controls the position of the tickmarks (respectively of the <see cref="TickmarkStyle">tickmark
        /// style</see> that controls the appearance of the tickmark). The value of this property can be
        /// one of the following:
        /// <list type="bullet">
        /// <item><description><see cref="Position.Center" /></description></item>
        /// <item><description><see cref="Position.On" /></description></item>
        /// <item><description><see cref="Position.Inside" /></description></item>
        /// <item><description><see cref="Position.Outside" /></description></item>
        /// </list>
        /// </summary>
        /// <value>The position of the tickmark.</value>
        [DefaultValue(c_defaultPosition),] //[default]
        [RefreshProperties(RefreshProperties.All),] //[refresh_properties]
        [EldevexCategory(EldevexCategoryType.Layout),] //[extended_category]
        [TypeConverter(typeof(AutoPositionTypeConverter)),] //[type_convert]
        [NotifyParentProperty(true),] //[propagate_to_parent]
        [EldevexDescription("TickMark.Position"),] //[extended_description]
        public Position Position
        {
            get
            {
                if (!IsLinkedPosition())
                    return m_position;
                return TickmarkLink.Position;
            }
            set
            {
                // The value is validated before it is stored, so an invalid enum value never marks
                // Position as set.
                AutoEnum.ValidatePosition(value);
                m_position = Properties.Set(value, PropertyIndex.Position);
                InvalidateGauge();
            }
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsLinkedPosition()
        {
            return TickmarkLink != null &&
                   !Properties.IsSet(PropertyIndex.Position);
        }

        #endregion

        #region Label

        /// <summary>
        /// The label attributes encapsulate all properties related to the scale tickmark labels and their positioning with respect to the tickmarks.
        /// </summary>
        /// <value>Reference to a <see cref="LabelAttributes">LabelAttributes</see> object that describes the tickmark labels.</value>
        [NotifyParentProperty(true),] //[propagate_to_parent]
        [EldevexDescription("TickMark.Label"),] //[extended_description]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content),] //[code_dom_serialization_mode]
        [EldevexCategory(EldevexCategoryType.Behavior),] //[extended_category]

        public LabelAttributes Label
        {
            get { return m_label; }
        }

        #endregion

        #region Step

        /// <summary>
        /// The step is resolved in a fixed order: an inherited step from the scale-level tickmark
        /// comes first, then an explicit Step on this tickmark, and only after that the automatic
        /// calculation. Moving the auto branch earlier would override both inherited and explicit
        /// steps.
        /// </summary>
        internal double AppliedStep
        {
            get
            {
                if (IsLinkedStep())
                    return TickmarkLink.AppliedStep;
                if (!IsAutoStep())
                    return Step;

                Scale scale = RelatedBaseSection.RelatedScale;
                
                // In auto mode the major step comes from the section's tickmark collection. Medium
                // and minor steps are then derived from it by halving. For example, a major step
                // of 10 gives a medium step of 5 and a minor step of 2.5.
                if (Type == TickmarkType.Major)
                    return RelatedBaseSection.Tickmarks.ComputeOptimumMajorTickmarkStep();

		        // A medium auto step falls to 0 when the available physical range is below the
		        // configured threshold. Otherwise it is half the major applied step.
		        if (Type == TickmarkType.Medium)
		        {
                    IAutoStepConfiguration config = scale.AutoStepConfiguration;

                    return
                        (config.AvailablePhysicalRange < config.MaximumPhysicalRangeWhenMediumTickmarksDisappear)
                            ? 0
                            : RelatedBaseSection.Tickmarks.Major.AppliedStep / 2;
		        }
                else
		        {
                    // The minor threshold is twice the medium one, so minor marks drop out before
                    // medium marks do. For example, with a threshold of 100 and a range of 150,
                    // the medium step is kept and the minor step is 0. Because the minor step
                    // halves the medium step, it is also 0 whenever the medium step is 0.
                    IAutoStepConfiguration config = scale.AutoStepConfiguration;

                    return
                        (config.AvailablePhysicalRange <
                         config.MaximumPhysicalRangeWhenMediumTickmarksDisappear * 2)
                            ? 0
                            : RelatedBaseSection.Tickmarks.Medium.AppliedStep / 2;
		        }
            }
        }

        /// <summary>
        /// Gets or sets the logical distance between the tickmarks.
        /// </summary>
        /// <value>The logical distance between the tickmarks. The default value is -1.</value>
        [EldevexCategory(EldevexCategoryType.Behavior),] //[extended_category]
        [AutoTypeConverterOption (AutoTypeConverterOption.HasNoAutoCalculatedValue),] //[type_converter]
        [DefaultValue(c_defaultStep),] //[default]
        [EldevexDescription("TickMark.Step"),] //[extended_description]
        [TypeConverter(typeof(AutoDoubleTypeConverter)),] //[type_convert]
        [NotifyParentProperty(true)] //[propagate_to_parent]
        public double Step
        {
            get
            {
                // When the step is linked, the link's raw Step is returned. That value may itself
                // be negative, meaning auto. Use AppliedStep to get the spacing that is actually
                // used.
                if (!IsLinkedStep())
                    return m_step;
                return TickmarkLink.Step;
            }
            set
            {
                m_step = Properties.Set(value, PropertyIndex.Step);
                InvalidateGauge();
            }
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsLinkedStep()
        {
            return TickmarkLink != null &&
                   !Properties.IsSet(PropertyIndex.Step);
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsAutoStep()
        {
            // Any negative stored step means automatic spacing. This check reads the field
            // directly, so a linked tickmark is never treated as auto here. Its step is taken from
            // the link instead.
            return
                (m_step < 0F) &&
                !IsLinkedStep();
        }

        #endregion

        #region Style

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeStyle()
        {
            return false;
        }

        /// <summary>
        /// Gets or sets the style of the tickmark.
        /// </summary>
        /// <value>The style of the tickmark.</value>
        /// <remarks>
        /// All <link DravoTec.WinForms.Gauge.TickmarkStyle, values of type TickmarkStyle>
        /// are organized in the following manner (let X be a digit):
        /// <list type="bullet">
        /// <item><description><c>TickmarkStyleXX_Y</c> - a series of images representing an equivalent style, for example, <c>TickmarkStyle01_1</c> and <c>TickmarkStyle01_2</c>.</description></item>
        /// </list>
        /// </remarks>
        /// <p class="note">
        /// This members is viewed by <a href="ms-help://Tiburon/vs/vs2005/whidbeyver_vscol.xml.MS_VSIPCC.v80.ms-help://Tiburon/csref/htm/VS_l_Xml_XML_Language_Properties.htm">IntelliSense</a> MS-HELP:link="VS_l_Xml_XML_Language_Properties.htm".
        /// </p>
        [TypeConverter(typeof(AutoTickmarkStyleConverter)),] //[type_convert]
        [NotifyParentProperty(true),] //[propagate_to_parent]
        [Editor("DravoTec.Designer.Gauge.StyleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),] //[editor]
        [StyleEditor(4, 2, 2f)] //[built_in_editor]
        [EldevexCategory(EldevexCategoryType.Appearance),] //[extended_category]
        [EldevexDescription("Tickmark.Style"),] //[extended_description]
        public TickmarkStyle TickmarkStyle
        {
            get
            {
                if (!IsLinkedStyle())
                    return m_tickmarkStyle;
                return TickmarkLink.TickmarkStyle;
            }
            set
            {
                m_tickmarkStyle = Properties.Set(value, PropertyIndex.TickmarkStyle);
                InvalidateGauge();
            }
        }

        /// <summary>
        /// Obsolete. Please use <see cref="TickmarkStyle" /> instead.
        /// </summary>
        [Obsolete("Property Style is obsolete. Use TickmarkStyle instead.")]
        [Browsable(false)]
        public TickmarkStyle Style
        {
            get { return TickmarkStyle; }
            set { TickmarkStyle = value; }
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsLinkedStyle()
        {
            return TickmarkLink != null &&
                   !Properties.IsSet(PropertyIndex.TickmarkStyle);
        }

        #endregion

        internal GraphicalLeaf CreateTickmarkLeaf(IHitTestTarget target)
        {
            // A style of None produces no graphic at all. Callers must handle a null leaf.
            if (TickmarkStyle == TickmarkStyle.None)
                return null;

	        MetaDataTickmark metaData =
                ResourceLibrary.Current.GetTickmark(TickmarkStyle);
	        // The image comes from the gauge's cache, so tickmarks that share a style reuse the
	        // same cached image.
	        CachedImage image = RelatedGauge.Cache[metaData.Image];
	        return image.CreateLeaf(target, this);
        }

        #endregion

        /// <summary>
        /// The label is the only nested container, and it is registered under the Label index so
        /// its state is kept with this tickmark.
        /// </summary>
        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            PropertyManager.ContainerCollection containers =
                new PropertyManager.ContainerCollection(1);

            containers.Add(m_label, PropertyIndex.Label);

            return containers;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(
            BinaryWriter savedPropertyManagers,
            int level,
            int index,
            bool reverseOperations,
            out bool isAnyPropertySet,
            out bool isAnyPropertyDirty)
        {
            // Saving goes in a fixed layout: this object's own state at (level, index), the base
            // class at (level + 1, 0), and the label container at (level + 1, 1).
            // RestorePropertyManagers must read back the same slots in the same order, or the
            // restored state will be attributed to the wrong object.
            Properties.SaveState(savedPropertyManagers, level, index);

            base.ResolveNestedProperties(
                savedPropertyManagers,
                level + 1,
                0,
                reverseOperations,
                out isAnyPropertySet,
                out isAnyPropertyDirty);

            GetPropertyManagerContainers().ResolveNestedProperties(
                ref Properties,
                savedPropertyManagers,
                level + 1,
                1,
                reverseOperations,
                ref isAnyPropertySet,
                ref isAnyPropertyDirty);
        }

        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(
            BinaryReader savedPropertyManagers,
            int level,
            int index,
            bool reverseOperations)
        {
            // This mirrors the slot order used in ResolveNestedProperties. Keep the two methods in
            // step.
            Properties.RestoreFromState(savedPropertyManagers, level, index);

            base.RestorePropertyManagers(
                savedPropertyManagers,
                level + 1,
                0,
                reverseOperations);

            GetPropertyManagerContainers().RestorePropertyManagers(
                ref Properties,
                savedPropertyManagers,
                level + 1,
                1,
                reverseOperations);
        }

        /// <summary>
        /// Dirty state is cleared on the base class first and then on the label container, so
        /// nested label properties are included.
        /// </summary>
        protected override void ResetDirty()
        {
            base.ResetDirty();
            GetPropertyManagerContainers().ResetDirty(ref Properties);
        }

        /// <summary>
        /// This follows the same order as ResetDirty: the base class first, then the label
        /// container.
        /// </summary>
        protected override void MakeSetDirty()
        {
            base.MakeSetDirty();
            GetPropertyManagerContainers().MakeSetDirty(ref Properties);
        }

        #region Persistence
        
        [CLSCompliant(false)]
        protected override void Save(
            IPersistWriter writer)
        {
            base.Save(writer);

            Properties.Save(writer);

            PersistableStyle persistStyle = writer.Style;

            if (Properties.ShouldSerialize(writer, PropertyIndex.Size))
                writer.Write(PropertyNames[PropertyIndex.Size], m_size);

            if (Properties.ShouldSerialize(writer, PropertyIndex.PositionCustom))
                writer.Write(PropertyNames[PropertyIndex.PositionCustom], m_positionCustom);

            if (Properties.ShouldSerialize(writer, PropertyIndex.Position))
                writer.WriteEnum(PropertyNames[PropertyIndex.Position], (ulong) m_position, typeof (Position));

            // The label is always written as an object, whether or not any of its values were set.
            writer.WriteObject(PropertyNames[PropertyIndex.Label], m_label, typeof (LabelAttributes));

            if (Properties.ShouldSerialize(writer, PropertyIndex.Step))
                writer.Write(PropertyNames[PropertyIndex.Step], m_step);

            // The style is always written, even when it was never set locally.
            writer.WriteObject(PropertyNames[PropertyIndex.TickmarkStyle], m_tickmarkStyle, typeof(TickmarkStyle));
        }
        
        [CLSCompliant(false)]
        protected override void Load(
            IPersistReader reader)
        {
            base.Load(reader);

            Properties.Load(reader);

            PersistableStyle persistStyle = reader.Style;
            // Bit 1 of the persist style decides whether missing values fall back to defaults.
            // When the bit is clear, every property not found in the stream is reset. When it is
            // set, a missing value leaves the current field untouched.
            bool styleIncludeDefaults = ((int)persistStyle & 1) == 0;
            bool valueRead = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.Size))
            {
                float val = 0f;
                valueRead = reader.Read(PropertyNames[PropertyIndex.Size], ref val);
                if (valueRead)
                    m_size = Properties.Set(val, PropertyIndex.Size);
            }
            // A Size entry that is absent or was not read resets the size only when defaults are
            // included.
            if (styleIncludeDefaults && !valueRead)
                ResetSize();
            // valueRead is cleared before each property. Otherwise a successful read of the
            // previous property would suppress the reset of the next one.
            valueRead = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.PositionCustom))
            {
                float val = 0f;
                valueRead = reader.Read(PropertyNames[PropertyIndex.PositionCustom], ref val);
                if (valueRead)
                    m_positionCustom = Properties.Set(val, PropertyIndex.PositionCustom);
            }
            if (styleIncludeDefaults && !valueRead)
                ResetPositionCustom();
            valueRead = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.Position))
            {
                // ReadEnum reports whether it succeeded through valueRead, which controls both the
                // assignment and the reset that may follow.
                Position val = (Position) reader.ReadEnum(PropertyNames[PropertyIndex.Position], typeof (Position),
                                                          out valueRead);
                if (valueRead)
                    m_position = Properties.Set(val, PropertyIndex.Position);
            }
            if (styleIncludeDefaults && !valueRead)
                ResetPosition();
            valueRead = false;

            // The label is replaced only when it was actually read. Unlike the other properties,
            // it is never reset when defaults are included.
            if (Properties.ShouldSerialize(reader, PropertyIndex.Label))
            {
                LabelAttributes val = (LabelAttributes) reader.ReadObject(PropertyNames[PropertyIndex.Label], m_label,
                                                                          typeof (LabelAttributes), out valueRead);
                if (valueRead)
                    m_label = val;
            }
            valueRead = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.Step))
            {
                double val = 0d;
                valueRead = reader.Read(PropertyNames[PropertyIndex.Step], ref val);
                if (valueRead)
                    m_step = Properties.Set(val, PropertyIndex.Step);
            }
            // A missing step with defaults included returns the tickmark to automatic spacing.
            if (styleIncludeDefaults && !valueRead)
                    ResetStep();
            valueRead = false;

            // The style is assigned only when it was read. When defaults are included and no value
            // was found, it is replaced by a new TickmarkStyle value.
            if (Properties.ShouldSerialize(reader, PropertyIndex.TickmarkStyle))
            {
                TickmarkStyle val =
                    (TickmarkStyle)reader.ReadObject(PropertyNames[PropertyIndex.TickmarkStyle], m_tickmarkStyle, typeof(TickmarkStyle), out valueRead);
                if (valueRead)
                    m_tickmarkStyle = val;
            }
            if (styleIncludeDefaults && !valueRead)
                    m_tickmarkStyle = new TickmarkStyle();
        }

        #region Reset methods

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeSize()
        {
            // The designer persists Size only when it was set locally. Inherited and default
            // values are not written.
            return Properties.IsSet(PropertyIndex.Size);
        }

        [EditorBrowsable(EditorBrowsableState.Never),] //[hide_member]
        public void ResetSize()
        {
            // Resetting clears the local flag. After that, the getter again returns the linked
            // size or the type default.
            m_size = Properties.Reset(PropertyIndex.Size, 0f);
            Repaint();
        }

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializePositionCustom()
        {
            return Properties.IsSet(PropertyIndex.PositionCustom);
        }

        [EditorBrowsable(EditorBrowsableState.Never),] //[hide_member]
        public void ResetPositionCustom()
        {
            m_positionCustom = Properties.Reset(PropertyIndex.PositionCustom, c_defaultPositionCustom);
            Repaint();
        }

        [HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
        public bool ShouldSerializePosition()
        {
            return Properties.IsSet(PropertyIndex.Position);
        }

        [EditorBrowsable(EditorBrowsableState.Never),] //[hide_member]
        public void ResetPosition()
        {
            // Resetting restores Center and re-enables inheritance from the scale-level tickmark.
            m_position = Properties.Reset(PropertyIndex.Position, c_defaultPosition);
            Repaint();
        }

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeStep()
        {
            return Properties.IsSet(PropertyIndex.Step);
        }

        /// <summary>
        /// Resets the <see cref="Step">Step</see> property to its default value.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never),] //[hide_member]
        public void ResetStep()
        {
            // Resetting the step returns it to -1, so spacing becomes automatic again unless a
            // link supplies it.
            m_step = Properties.Reset(PropertyIndex.Step, c_defaultStep);
            Repaint();
        }

        #endregion

        #endregion
    }
}
