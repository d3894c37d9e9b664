/*
 * Draws the border of a radial gauge and persists a single setting, the border style. The style
 * selects a library item, and CreateBorderTreeItem builds the border's image leaf from that item's
 * image in the gauge cache. On every tree update the inside-items node is sized to the style's
 * maximum scale radius. GetClippingPath picks an inside path from the masks the leaf carries. As
 * in LinearBorder, a property manager tracks set and dirty state: undo/redo state records this
 * class at the current level and the base at the next, and Save/Load run base first.
 */
namespace DravoTec.WinForms.Gauge {
    using System;
    using System.ComponentModel;
    using System.Reflection;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Drawing.Drawing2D;
    using SysaVo.WinForms.Internal;
    using DravoTec.WinForms.Gauge.Primitives;
    using DravoTec.WinForms.Gauge.Tree;
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.VectorialEngine;
    using DravoTec.WinForms.Gauge.HitDetection;

    /// <summary>Represents a radial border.</summary>
    public sealed class RadialBorder : Border, IPropertyManagerContainer {
        // Border style
        private RadialBorderStyle m_borderStyle;

        // Property manager to handle value types dirtiness and inheritance.
        // Must be declared after default values above.
        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { 0 });
        /// <summary>
        /// Default read by the constructor, ShouldSerializeBorderStyle, ResetBorderStyle and Load
        /// when a full stream lacks the style.
        /// </summary>
        private static readonly RadialBorderStyle s_defaultStyle = RadialBorderStyle.CircularBorder21;

        // Property names and indices.
        private static readonly string[] PropertyNames = 
            new string[] { "BorderStyle" };
        /// <summary>
        /// Must match the position of "BorderStyle" in PropertyNames.
        /// </summary>
        private static class PropertyIndex {
            public const int BorderStyle = 0;
        }

        [Browsable(false)]
        public RadialBorder(RadialGauge gauge) : base(gauge) {
            // Initialise only non value types - to avoid dirtying property managers.
            m_borderStyle = s_defaultStyle;
        }

        /// <summary>Returns the size of the inner border in System units. This property is retrieved from the RenderingSystem.</summary>
        protected override SizeF InnerBorderSizeF {
            get {
                InnerRadialGauge inner = (InnerRadialGauge)RelatedGauge.RelatedInnerGauge;
                // A radial border is square: the inner gauge size, converted to system units, is
                // used for both sides, so a width of 120 gives SizeF(120, 120).
                float innerWidth = RelatedGauge.OuterGauge.RenderingSystem.ToSystemWidth(inner.Size);
                return new SizeF(innerWidth, innerWidth);
            }
        }

        internal override void rootNode_Update(object sender, UpdateEventArgs e) {
            // The base update runs first, then the inside items are sized.
            base.rootNode_Update(sender, e);
            if (Visible) {
                // Decide the max scale radius to use
                MetaDataRadialBorder metaData = ResourceLibrary.Current.GetRadialBorder(BorderStyle);
                // The metadata is looked up on each update, so a new style's radius takes effect
                // on the next update; a hidden border leaves the node at size 1.
                InsideItemsNode.Size = metaData.MaxScaleRadius;
            } else {
                InsideItemsNode.Size = 1;
            }
        }

        /// <summary>
        /// <para>Gets or sets the radial border style.</para>
        /// </summary>
        [NotifyParentProperty(true)]
        [Editor("DravoTec.Designer.Gauge.StyleEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
        EldevexCategory(EldevexCategoryType.Appearance),
        EldevexDescription("RadialBorder.Style"),
        StyleEditor(2, 2, 1f, "Glare, InsideEffects", "Border")]
        public RadialBorderStyle BorderStyle {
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
        /// Old alias that forwards both ways to BorderStyle; ShouldSerializeStyle returning false
        /// keeps it out of designer serialization.
        /// </summary>
        [Browsable(false)]
        [Obsolete("Property Style is obsolete. Use BorderStyle instead.")]
        public RadialBorderStyle Style {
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
            // The style is serialized only when it differs from CircularBorder21.
            return BorderStyle != s_defaultStyle;
        }
        /// <summary/>
        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public void ResetBorderStyle() {
            // Uses the setter, so a reset also raises OnStyleChanged and invalidates the gauge.
            BorderStyle = s_defaultStyle;
        }

        internal override IMetaDataBorder GetLibraryItem() {
            return ResourceLibrary.Current.GetRadialBorder(BorderStyle);
        }

        internal override IMaskable CreateBorderTreeItem(IHitTestTarget target, IColorable colorable) {
            MetaDataRadialBorder metaDataBorder = (MetaDataRadialBorder)GetLibraryItem();
            // The leaf comes from the gauge's cache entry for the style's image and is cast to
            // ImageLeaf, the type GetClippingPath expects to receive back.
            return (ImageLeaf)RelatedGauge.Cache[metaDataBorder.Image].CreateLeaf(target, colorable);
        }

        internal override System.Drawing.Drawing2D.GraphicsPath GetClippingPath(IMaskable borderTreeItem, UpdateEventArgs e) {
            ImageLeaf leaf = (ImageLeaf)borderTreeItem;
            GraphicsPath[] path = null;
            // An inside mask is used only when there is exactly one of it and no BorderClipping
            // mask; InsideColor is tried before AlternateInsideColor. A leaf with one InsideColor
            // mask and one BorderClipping mask falls through to BorderClipping.
            if (leaf.Masks.CountMask(MaskTypes.InsideColor) == 1 && leaf.Masks.CountMask(MaskTypes.BorderClipping) == 0) {
                path = leaf.GetHitTestPaths(MaskTypes.InsideColor);
            } else if (leaf.Masks.CountMask(MaskTypes.AlternateInsideColor) == 1 && leaf.Masks.CountMask(MaskTypes.BorderClipping) == 0) {
                path = leaf.GetHitTestPaths(MaskTypes.AlternateInsideColor);
            } else {
                path = leaf.GetHitTestPaths(MaskTypes.BorderClipping);
            }

            // Only the first path is returned; an empty array throws IndexOutOfRangeException.
            return path[0];
        }

        private PropertyManager.ContainerCollection GetPropertyManagerContainers() {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty) {
            // This layer's state is written at (level, index) and the base at the next level with
            // index 0; the out flags are then combined with this layer's own.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, ArrayUtil.CheckedAdd(level, 1), 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
            isAnyPropertySet |= Properties.IsAnySet;
            isAnyPropertyDirty |= Properties.IsAnyDirty;
        }
        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations) {
            // Must mirror ResolveNestedProperties: this layer at level, the base at level + 1.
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
        /// Saves the RadialBorder control.
        /// </summary>
        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer) {
            base.Save(writer); // Base method might do an early complete Save.

            bool completeSave = false;

            if (completeSave)
                return;

            IPersistBase persist = writer; // For Property: Style
            // Manager state comes first, and then the style, which is written every time.
            Properties.Save(writer);
            writer.WriteObject("BorderStyle", m_borderStyle, typeof(RadialBorderStyle));
        }

        /// <summary>
        /// Loads the RadialBorder control.
        /// </summary>
        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader) {
            base.Load(reader); // Base method might do an early complete Save.

            bool completeSave = false;

            if (completeSave)
                return;

            IPersistBase persist = reader; // For Property: Style
            Properties.Load(reader);
            // True for a full stream, where a missing style resets to the default; in a difference
            // stream a missing style keeps its current value.
            bool readDefaults = (persist.Style & PersistableStyle.StyleDiff) == PersistableStyle.StyleFull;
            bool found = false;

            if (Properties.ShouldSerialize(reader, PropertyIndex.BorderStyle)) {
                // The current style is the fallback; it is stored with a plain field write, so no
                // StyleChanged event is raised while loading.
                RadialBorderStyle borderStyle = (RadialBorderStyle)reader.ReadObject("BorderStyle", m_borderStyle, typeof(RadialBorderStyle), out found);
                if (found)
                    m_borderStyle = borderStyle;
            }
            // A missing style falls back to s_defaultStyle, the value omitted when saving.
            if (readDefaults && !found)
                m_borderStyle = s_defaultStyle;
        }
    }
}
