/*
 * Draws the border of a linear gauge and persists its two settings, the style and the inverted
 * flag. GetLibraryItem turns the style into a library item, picking it by the gauge's orientation.
 * CreateBorderTreeItem builds a composite image leaf from that item, configured by a nested object
 * that reads the rendering system's border box on each query and flips the image while Inverted is
 * true. GetClippingPath later asks that leaf for the clipping edge of the current item. A property
 * manager records which values were set or changed, and the setters, Reset methods, Save/Load and
 * undo/redo state methods all go through it.
 */
namespace DravoTec.WinForms.Gauge {
    using System;
    using System.ComponentModel;
    using System.Reflection;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Drawing.Drawing2D;
    using DravoTec.WinForms.Gauge.Primitives;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Tree;
    using DravoTec.WinForms.Gauge.VectorialEngine;
    using DravoTec.WinForms.Gauge.HitDetection;
    using SysaVo.WinForms.Internal;
    using DravoTec.WinForms.Gauge.Designer;

    /// <summary>Represents a linear border.</summary>
    public sealed class LinearBorder : Border, IInvertable, IPropertyManagerContainer {
        #region Fields (and defaults)
        // Border style
        private LinearBorderStyle m_borderStyle;
        // Inverted state
        private bool m_inverted;

        // Property manager to handle value types dirtiness and inheritance.
        // Must be declared after default values above.
        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { 0x01 });
        /// <summary>
        /// Default read by the constructor, ShouldSerializeBorderStyle, ResetBorderStyle and Load
        /// when a full stream lacks the style.
        /// </summary>
        private static readonly LinearBorderStyle s_defaultStyle = LinearBorderStyle.LinearBorder20;
        /// <summary>
        /// A const so it can also feed the DefaultValue attribute on Inverted.
        /// </summary>
        private const bool s_defaultInverted = false;
        /// <summary>
        /// Created once and handed to every leaf CreateBorderTreeItem builds; it stores no numbers
        /// of its own, so leaves always see the current border box and Inverted value.
        /// </summary>
        private BorderCompositeImageConfiguration m_config;

        // Property names and indices.
        private static readonly string[] PropertyNames =
            new string[] { "Inverted", "BorderStyle" };
        /// <summary>
        /// Each constant is a position in PropertyNames and must match it: Inverted is 0 and
        /// BorderStyle is 1.
        /// </summary>
        private static class PropertyIndex {
            public const int Inverted = 0;
            public const int BorderStyle = 1;
        }
        #endregion

        [Browsable(false)]
        public LinearBorder(BaseGauge gauge) : base(gauge) {
            // Initialise only non value types - to avoid dirtying property managers.
            m_borderStyle = s_defaultStyle;
            // Plain field writes, not Properties.Set, so a new border starts with nothing recorded
            // in the manager.
            m_inverted = s_defaultInverted;

            // Must run in the constructor so m_config exists before CreateBorderTreeItem passes it
            // to a leaf.
            m_config = new BorderCompositeImageConfiguration(this);
        }

        /// <summary>Returns the size of the inner border in System units. This property is retrieved from the RenderingSystem.</summary>
        protected override SizeF InnerBorderSizeF {
            get {
                // Width
                InnerBaseLinearGauge inner = (InnerBaseLinearGauge)RelatedGauge.RelatedInnerGauge;
                // Throws an invalid cast if the related inner gauge is not an
                // InnerBaseLinearGauge; the inner size is converted to system units by the outer
                // gauge's rendering system.
                return RelatedGauge.OuterGauge.RenderingSystem.ToSystemSize(inner.Size);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the linear gauge inverted state.
        /// </summary>
        /// <remarks>
        /// <para>The linear gauge inverted state is represented by the Inverted property.
        /// You choose a value from the Boolean values of True (the gauge is inverted) or False (the gauge is not inverted).
        /// By default, Inverted is set to False.</para>
        /// 
        /// <para>The Inverted property is only defined if the outer gauge is a linear gauge.</para>
        /// </remarks>
        /// <example>
        /// Here is an example of setting the LinearBorder Inverted property:
        /// <code>
        /// gauge.OuterGauge.Layout.Border.Inverted = true;
        /// </code>
        /// </example>
        [NotifyParentProperty(true)]
        [DefaultValue(s_defaultInverted),
        EldevexCategory(EldevexCategoryType.Layout),
        EldevexDescription("LinearBorder.Inverted")]
        public bool Inverted {
            get { return m_inverted; }
            set {
                // Goes through Properties so the set and dirty state read by
                // ShouldSerializeInverted, Save and the undo state methods follows the change;
                // unlike BorderStyle, no StyleChanged event is raised.
                m_inverted = Properties.Set(value, PropertyIndex.Inverted);
                InvalidateGauge();
            }
        }

        internal override IMetaDataBorder GetLibraryItem() {
            StyleTargetTypes styleTargetType;
            // The same BorderStyle maps to different art per orientation: horizontal asks for
            // items fit for horizontal gauges or digital panels (flags combined), anything else
            // for vertical gauges.
            if (m_gauge.RenderingSystem.Border.Orientation == DravoTec.WinForms.Gauge.Customization.Orientation.Horizontal) {
                styleTargetType = StyleTargetTypes.HorizontalGauge | StyleTargetTypes.DigitalPanel;
            } else {
                styleTargetType = StyleTargetTypes.VerticalGauge;
            }
            return ResourceLibrary.Current.GetLinearBorder(BorderStyle, styleTargetType);
        }

        internal override IMaskable CreateBorderTreeItem(IHitTestTarget target, IColorable colorable) {
            // Assumes the library returns a MetaDataLinearBorder for a linear style; any other
            // type throws here.
            MetaDataLinearBorder metaDataBorder = (MetaDataLinearBorder)GetLibraryItem();
            return new CompositeImageLeaf(target, colorable, metaDataBorder, m_config);
        }
        /// <summary>
        /// The item is fetched again from the current style and orientation rather than kept from
        /// CreateBorderTreeItem; borderTreeItem must be the CompositeImageLeaf that method built.
        /// </summary>
        internal override System.Drawing.Drawing2D.GraphicsPath GetClippingPath(IMaskable borderTreeItem, UpdateEventArgs e) {
            MetaDataLinearBorder metaDataBorder = (MetaDataLinearBorder)GetLibraryItem();
            CompositeImageLeaf leaf = (CompositeImageLeaf)borderTreeItem;
            GraphicsPath path = leaf.CreateClippingPath(metaDataBorder.ClippingEdge, e);
            return path;
        }

        /// <summary>
        /// <para>Gets or sets the linear border style.</para>
        /// </summary>
        /// <example>
        /// Here is an example of setting the border style to LinearBorderStyle.LinearBorder16:
        /// <code>
        /// gauge.OuterGauge.Layout.Border.BorderStyle = LinearBorderStyle.LinearBorder16;
        /// </code>
        /// </example>
        [Editor("DravoTec.Designer.Gauge.StyleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
        EldevexCategory(EldevexCategoryType.Appearance),
        EldevexDescription("LinearBorder.Style"),
        StyleEditor(2, 4, 0.6f, "Glare, InsideEffects", "Border")]
        [NotifyParentProperty(true)]
        public LinearBorderStyle BorderStyle {
            get { return m_borderStyle; }
            set {
                // Stores through Properties, then raises OnStyleChanged before the gauge is
                // invalidated.
                m_borderStyle = Properties.Set(value, PropertyIndex.BorderStyle);
                OnStyleChanged(EventArgs.Empty);
                InvalidateGauge();
            }
        }
        /// <summary>
        /// Old alias that forwards both ways to BorderStyle, so it triggers the same events;
        /// ShouldSerializeStyle returning false keeps it out of designer serialization.
        /// </summary>
        [Obsolete("Property Style is obsolete. Use BorderStyle instead.")]
        [Browsable(false)]
        public LinearBorderStyle Style {
            get {
                return BorderStyle;
            }
            set {
                BorderStyle = value;
            }
        }
        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeStyle() {
            return false;
        }
        /// <summary/>
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public bool ShouldSerializeBorderStyle() {
            // The style is serialized only when it differs from the default, so after
            // ResetBorderStyle this returns false.
            return BorderStyle != s_defaultStyle;
        }
        /// <summary/>
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public void ResetBorderStyle() {
            // Uses the setter rather than Properties.Reset, so it also raises OnStyleChanged and
            // invalidates the gauge, which ResetInverted does not.
            BorderStyle = s_defaultStyle;
        }

        private PropertyManager.ContainerCollection GetPropertyManagerContainers() {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty) {
            // This layer's manager state is written at (level, index), then the base layer at the
            // next level with index 0, so each layer of the hierarchy gets its own slot.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, ArrayUtil.CheckedAdd(level, 1), 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
            // The out flags end up true if this layer or any base layer has a property set or
            // dirty.
            isAnyPropertySet |= Properties.IsAnySet;
            isAnyPropertyDirty |= Properties.IsAnyDirty;
        }
        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations) {
            // Reads in the same order ResolveNestedProperties wrote: this layer at level, the base
            // at level + 1; changing one order without the other restores state into the wrong
            // layer.
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }
        protected override void ResetDirty() {
            base.ResetDirty();

            // The base is cleared first, then this class's own manager.
            Properties.ResetDirty();
        }
        protected override void MakeSetDirty() {
            base.MakeSetDirty();

            // Applied to the base first, then to this class's own manager.
            Properties.MakeSetDirty();
        }

        // --- Save/Load implementation.

        /// <summary>
        /// Saves the LinearBorder control.
        /// </summary>
        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer) {
            // Base values go into the stream ahead of this class's, and Load reads them in that
            // same order.
            base.Save(writer); // Base method might do an early complete Save.

            bool completeSave = false;

            if (completeSave)
                return;

            IPersistBase persist = writer; // For Property: Style
            // Manager state is written before the values; Load reads it at the same point, so
            // ShouldSerialize on the reader sees the same decisions.
            Properties.Save(writer);
            // Inverted is written only when the manager allows it, whereas BorderStyle is written
            // every time.
            if (Properties.ShouldSerialize(writer, PropertyIndex.Inverted))
                writer.Write("Inverted", m_inverted);
            writer.WriteObject("BorderStyle", m_borderStyle, typeof(LinearBorderStyle));
        }

        /// <summary>
        /// Loads the LinearBorder control.
        /// </summary>
        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader) {
            base.Load(reader); // Base method might do an early complete Save.

            bool completeSave = false;

            if (completeSave)
                return;

            IPersistBase persist = reader; // For Property: Style
            Properties.Load(reader);
            // True when the StyleDiff bits of the persist style equal StyleFull, that is, a full
            // rather than a difference stream; then a missing value falls back to its default,
            // while in a difference stream it keeps the current value.
            bool readDefaults = (persist.Style & PersistableStyle.StyleDiff) == PersistableStyle.StyleFull;
            bool found = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.Inverted)) {
                bool inverted = false;
                // Read reports whether the key was present; only a found value is stored, through
                // Properties.Set so it is tracked as set.
                found = reader.Read("Inverted", ref inverted);
                if (found)
                    m_inverted = Properties.Set(inverted, PropertyIndex.Inverted);
            }
            // ResetInverted restores the default through Properties.Reset, not a plain field
            // write.
            if (readDefaults && !found)
                ResetInverted();

            // Cleared because it still holds the result for Inverted.
            found = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.BorderStyle)) {
                // The current style is passed as the fallback, and found tells whether the key
                // existed.
                LinearBorderStyle borderStyle = (LinearBorderStyle)reader.ReadObject("BorderStyle", m_borderStyle, typeof(LinearBorderStyle), out found);
                if (found)
                    m_borderStyle = borderStyle;
            }
            if (readDefaults && !found)
                m_borderStyle = s_defaultStyle;
        }
        /// <summary/>
        /// <exclude/>
        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeInverted() {
            // Inverted is serialized only when the manager records it as set, even if it equals
            // the default.
            return Properties.IsSet(PropertyIndex.Inverted);
        }
        /// <summary/>
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetInverted() {
            // Properties.Reset returns the default to store and updates the manager's record for
            // Inverted.
            m_inverted = Properties.Reset(PropertyIndex.Inverted, s_defaultInverted);
        }

        /// <summary>
        /// Maps the rendering system's border box onto the composite image on every query. For
        /// example, a box with X 10, Width 200 and Height 30 gives LeftPosition 10, RightPosition
        /// 210 and Thickness 30.
        /// </summary>
        private class BorderCompositeImageConfiguration : ICompositeImageConfiguration {
            private LinearBorder m_border;
            public BorderCompositeImageConfiguration(LinearBorder border) {
                m_border = border;
            }

            float ICompositeImageConfiguration.Thickness {
                get {
                    return m_border.RelatedGauge.RenderingSystem.BorderBoundingBox.Height;
                }
            }

            float ICompositeImageConfiguration.LeftPosition {
                get {
                    return m_border.RelatedGauge.RenderingSystem.BorderBoundingBox.X;
                }
            }

            bool ICompositeImageConfiguration.UseLeft {
                get {
                    return true;
                }
            }

            float ICompositeImageConfiguration.RightPosition {
                get {
                    RectangleF r = m_border.RelatedGauge.RenderingSystem.BorderBoundingBox;
                    return r.X + m_border.RelatedGauge.RenderingSystem.BorderBoundingBox.Width;
                }
            }

            bool ICompositeImageConfiguration.UseRight {
                get {
                    return true;
                }
            }

            FillerCoverage ICompositeImageConfiguration.Coverage {
                get {
                    return FillerCoverage.IncludeAll;
                }
            }

            Flipping ICompositeImageConfiguration.Flipping {
                get {
                    // An inverted border draws its image flipped; otherwise it is drawn as is.
                    if (m_border.Inverted) {
                        return Flipping.Flip;
                    } else {
                        return Flipping.NoFlip;
                    }
                }
            }

            bool ICompositeImageConfiguration.ClippingFromLeft {
                get {
                    return false;
                }
            }
        }
    }
}
