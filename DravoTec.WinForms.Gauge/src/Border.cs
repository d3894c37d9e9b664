/*
 * Defines the abstract base for gauge borders. It builds a small graphical tree under the
 * element's root node: outer and inner border shapes, a container for inside items that can be
 * clipped to the inner border, and a glare node. Each node's Update handler rebuilds its tree
 * items from the current Visible, Glare and InsideEffects values and the assembly-wide
 * BorderClipping flag, with shape creation and clipping geometry supplied by subclasses. The four
 * appearance properties are tracked by a PropertyManager, so they can be saved, loaded, reset and
 * dirty-tracked, and the colors fall back to the gauge palette while unset.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Runtime.CompilerServices;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.VectorialEngine;
using System.Drawing.Drawing2D;
using System.IO;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// Ancestor class for all border styles.
    /// </summary>
    public abstract class Border : BaseElement, ISupportSeveralColors, IBorder, IColorable, IViewable, IRenderingBorder, IPropertyManagerContainer
    {
        /// <summary>
        /// Tracks set and dirty state for the four properties below; slots are addressed by the
        /// PropertyIndex constants.
        /// </summary>
        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);
        /// <summary>
        /// The order of these names must match the PropertyIndex constants, because each constant
        /// is used as a position in this array.
        /// </summary>
        private readonly static string[] PropertyNames = { "Glare", "InsideEffects", "InsideColor", "AlternateInsideColor" };
        /// <summary>
        /// Gives each managed property a fixed slot; Set, Reset, IsSet and ShouldSerialize all take
        /// one of these values.
        /// </summary>
        private static class PropertyIndex
        {
            public const int Glare = 0;
            public const int InsideEffects = 1;
            public const int InsideColor = 2;
            public const int AlternateInsideColor = 3;
        }

        // private fields
        private const bool c_defaultGlare = false;
        /// <summary>
        /// Default returned by ResetInsideEffects (true) and declared as the designer DefaultValue
        /// for InsideEffects.
        /// </summary>
        private const bool s_defaultInsideEffects = true;
        /// <summary>
        /// Empty means no explicit color, so the InsideColor getter falls back to the palette.
        /// </summary>
        private Color m_insideColor;
        private Color m_alternateInsideColor;
        private bool m_glare;
        private bool m_insideEffects;
        /// <summary>
        /// The owning gauge, used for palette colors, layers and the rendering system; also
        /// returned by RelatedGauge.
        /// </summary>
        protected BaseGauge m_gauge;
        /// <summary>
        /// Backing delegate for StyleChanged, combined and removed only inside the synchronized
        /// accessors.
        /// </summary>
        private EventHandler m_styleEvent;

        /// <summary>
        /// Holds the inside-border shape; rebuilt by innerBorderNode_Update.
        /// </summary>
        private GraphicalNode m_innerBorderNode;
        /// <summary>
        /// Holds the outside-border shape; it is filled only when border clipping is enabled in the
        /// performance settings.
        /// </summary>
        private GraphicalNode m_outerBorderNode;
        /// <summary>
        /// Parent of m_insideItemsNode; its Clipping is set to the inner border path so inside
        /// items draw within that border.
        /// </summary>
        private GraphicalNode m_insideClippedNode;
        /// <summary>
        /// Hosts the gauge's inside items; exposed through InsideItemsNode and hidden when the user
        /// box is too small.
        /// </summary>
        private GraphicalNode m_insideItemsNode;
        /// <summary>
        /// Holds the glare shape, filled only when both Visible and Glare are true.
        /// </summary>
        private GraphicalNode m_glareNode;
        private Glare m_glareElement;

        /// <summary>
        /// Hit-test targets built once per border and passed to CreateBorderTreeItem, so hits on
        /// each shape report the matching BorderZone.
        /// </summary>
        private BorderHitTestTarget m_insideBorderTarget;
        private BorderHitTestTarget m_outsideBorderTarget;
        private BorderHitTestTarget m_glareTarget;



        internal Border(BaseGauge gauge)
        {

            // Fields are set before any node is wired, because the Update handlers read m_gauge
            // and the property values.
            m_gauge = gauge;
            m_glare = c_defaultGlare;
            m_insideEffects = s_defaultInsideEffects;
            m_insideItemsNode = new GraphicalNode();
            m_insideClippedNode = new GraphicalNode();
            m_innerBorderNode = new GraphicalNode();
            m_outerBorderNode = new GraphicalNode();
            m_glareNode = new GraphicalNode();

            // Outer then inner border shapes come first in the root's item list, ahead of the
            // inside items and the glare.
            RootNode.Items.Add(m_outerBorderNode);
            RootNode.Items.Add(m_innerBorderNode);
            // warning: m_innerBorderNode must be added BEFORE ALL inner elements 
            // (for example m_insideItemsNode ) otherwise containment tests within outer/inner shapes
            // will falsely return true as child elements will override the shape.

            m_insideClippedNode.Items.Add(m_insideItemsNode);
            // Only the clipped container is added to the root; the inside items reach the tree
            // through it, so its clipping applies to them.
            RootNode.Items.Add(m_insideClippedNode);

            // Added last, so the glare follows every other child of the root node.
            RootNode.Items.Add(m_glareNode);


            // Both border shapes are also registered in the Background layer under this border, so
            // they render with the gauge background.
            GraphicalLayerRootNode back = new GraphicalLayerRootNode(GaugeLayerType.Background);
            back.Add(m_outerBorderNode);
            back.Add(m_innerBorderNode);
            gauge.Layers.Add(back, this);

            // The glare gets its own layer, keyed by GlareElement; reading that property here
            // creates the Glare instance if it does not exist yet.
            GraphicalLayerRootNode glare = new GraphicalLayerRootNode(GaugeLayerType.Glare);
            glare.Add(m_glareNode);
            gauge.Layers.Add(glare, GlareElement);

            // The nodes start empty; their content is produced only when these handlers run during
            // a tree update.
            m_outerBorderNode.Update += new UpdateEventHandler(outerBorderNode_Update);
            m_innerBorderNode.Update += new UpdateEventHandler(innerBorderNode_Update);
            m_insideItemsNode.Update += new UpdateEventHandler(insideItemsNode_Update);
            m_glareNode.Update += new UpdateEventHandler(glareNode_Update);

            m_insideBorderTarget = new BorderHitTestTarget(this, BorderZone.InsideBorder);
            m_outsideBorderTarget = new BorderHitTestTarget(this, BorderZone.OutsideBorder);
            m_glareTarget = new BorderHitTestTarget(this, BorderZone.Glare);
        }

        /// <summary>
        /// Hides a node when the box is empty or either side is below the configured critical size
        /// after conversion by the update transform. Example: if the converted size is 4, a 3 x 100
        /// box is hidden and a 10 x 10 box is shown.
        /// </summary>
        private static void AdjustVisibilityForCriticalSize(GraphicalNode node, RectangleF boundingBox, UpdateEventArgs e)
        {
            float criticalPixelSize = AssemblySettings.Current.CriticalPixelSize;
            float criticalPixelSizeTransformed = ShareUtils.ComputePixelSize(criticalPixelSize, e.Transform);

            if (boundingBox.IsEmpty
                || boundingBox.Height < criticalPixelSizeTransformed
                || boundingBox.Width < criticalPixelSizeTransformed)
            {
                node.Visible = false;
            }
            else
            {
                node.Visible = true;
            }
        }

        /// <summary>
        /// Applies the size test to the root node against the physical bounding box before the base
        /// update runs, so a border that is too small is hidden as a whole.
        /// </summary>
        internal override void rootNode_Update(object sender, UpdateEventArgs e)
        {
            AdjustVisibilityForCriticalSize((GraphicalNode)sender, RelatedGauge.RenderingSystem.PhysicalBoundingBox, e);
            base.rootNode_Update(sender, e);
        }




        #region IRenderingBorder Members

        /// <summary>
        /// Shape description comes from the subclass through GetLibraryItem.
        /// </summary>
        IMetaDataBorder IRenderingBorder.MetaData
        {
            get
            {
                return GetLibraryItem();
            }
        }

        LocalImageCache IRenderingBorder.Cache
        {
            get { return RelatedGauge.Cache; }
        }

        bool IRenderingBorder.BorderVisible
        {
            get { return Visible; }
        }

        /// <summary>
        /// Null when the gauge has no outer gauge; otherwise the border of the gauge that contains
        /// this one.
        /// </summary>
        IRenderingBorder IRenderingBorder.OuterBorder
        {
            get
            {
                if (RelatedGauge.OuterGauge == null)
                {
                    return null;
                }
                else
                {
                    return RelatedGauge.OuterGauge.GetBorder();
                }
            }
        }

        SizeF IRenderingBorder.InnerBorderSize
        {
            get { return InnerBorderSizeF; }
        }

        /// <summary>
        /// Vertical only for a VerticalGauge; every other gauge type reports Horizontal.
        /// </summary>
        Orientation IRenderingBorder.Orientation
        {
            get
            {
                if (RelatedGauge is VerticalGauge)
                {
                    return Orientation.Vertical;
                }
                else
                {
                    return Orientation.Horizontal;
                }
            }
        }


        /// <summary>
        /// Size of the inner border, supplied by each concrete border and exposed to rendering
        /// through IRenderingBorder.InnerBorderSize.
        /// </summary>
        protected abstract SizeF InnerBorderSizeF
        {
            get;
        }
        #endregion



        #region rootNode events
        /// <summary>
        /// The node is cleared and its clipping dropped on every update, so hiding the border or
        /// turning border clipping off removes the old shape. When both hold, one outside-border
        /// item is built with the OutsideBorder mask passed to SetXOrVisibility with true, and its
        /// path is used only to invalidate the tree, not to clip drawing.
        /// </summary>
        private void outerBorderNode_Update(Object sender, UpdateEventArgs e)
        {
            m_outerBorderNode.Items.Clear();
            m_outerBorderNode.Clipping = null;
            if (Visible && (AssemblySettings.Current.PerformanceSettings & PerformanceSettings.BorderClipping) != 0)
            {
                IMaskable borderItem = CreateBorderTreeItem(m_outsideBorderTarget, this);
                borderItem.SetXOrVisibility(MaskTypes.OutsideBorder, true);

                m_outerBorderNode.Items.Add((GraphicalTreeItem)borderItem);
                m_outerBorderNode.Clipping = new TreeItemClipping(TreeItemClippingType.UseClippingAreaToInvalidateTreeOnly, GetClippingPath(borderItem, e));
            }
        }

        /// <summary>
        /// Rebuilt on each update: cleared first, then one item hit-tested as BorderZone.Glare is
        /// added with the Glare mask passed to SetXOrVisibility with true, only while Visible and
        /// Glare are both true.
        /// </summary>
        private void glareNode_Update(object sender, UpdateEventArgs e)
        {
            m_glareNode.Items.Clear();
            if (Visible && Glare)
            {
                IMaskable glare = CreateBorderTreeItem(m_glareTarget, this);
                glare.SetXOrVisibility(MaskTypes.Glare, true);
                m_glareNode.Items.Add((GraphicalTreeItem)glare);
            }
        }

        /// <summary>
        /// Clears the inner node and the inside clipping first, so a hidden border leaves neither a
        /// shape nor a clip on the inside items.
        /// </summary>
        private void innerBorderNode_Update(Object sender, UpdateEventArgs e)
        {
            m_innerBorderNode.Items.Clear();
            m_insideClippedNode.Clipping = null;
            if (Visible)
            {
                // Without border clipping a single item covers the whole border and uses the
                // border itself as hit-test target. With InsideEffects the Glare mask is passed
                // with false; without it the four color and outside-border masks are passed with
                // true.
                if ((AssemblySettings.Current.PerformanceSettings & PerformanceSettings.BorderClipping) == 0)
                {
                    // one shape, from outside border to inside border, and of concern only to color + Glare
                    IMaskable treeItem = CreateBorderTreeItem(this, this);
                    if (InsideEffects)
                    {
                        treeItem.SetXOrVisibility(MaskTypes.Glare, false);
                    }
                    else
                    {
                        treeItem.SetXOrVisibility(MaskTypes.Color | MaskTypes.InsideColor | MaskTypes.OutsideBorder | MaskTypes.AlternateInsideColor, true);
                    }
                    m_innerBorderNode.Items.Add((GraphicalTreeItem)treeItem);
                }
                else
                {
                    // two shapes
                    IMaskable borderItem = CreateBorderTreeItem(m_insideBorderTarget, this);
                    // InsideEffects selects the InsideBorder mask; otherwise the same four masks
                    // as the single-shape case are passed with true.
                    if (InsideEffects)
                    {
                        borderItem.SetXOrVisibility(MaskTypes.InsideBorder, true);
                    }
                    else
                    {
                        borderItem.SetXOrVisibility(MaskTypes.Color | MaskTypes.InsideColor | MaskTypes.OutsideBorder | MaskTypes.AlternateInsideColor, true);
                    }

                    m_innerBorderNode.Items.Add((GraphicalTreeItem)borderItem);
                    m_insideClippedNode.Clipping = new TreeItemClipping(TreeItemClippingType.Clipping, GetClippingPath(borderItem, e));
                }
            }
        }



        /// <summary>
        /// Inside items use the user bounding box rather than the physical one, so they can be
        /// hidden while the border is still drawn.
        /// </summary>
        private void insideItemsNode_Update(Object sender, UpdateEventArgs e)
        {
            AdjustVisibilityForCriticalSize(m_insideItemsNode, RelatedGauge.RenderingSystem.UserBoundingBox, e);
        }


        #endregion // rootNode events

        internal override BaseGauge RelatedGauge
        {
            get
            {
                return m_gauge;
            }
        }

        /// <summary>
        /// Subclasses create the shape item; the returned object must also be a GraphicalTreeItem,
        /// since the handlers cast it before adding it to a node.
        /// </summary>
        internal abstract IMaskable CreateBorderTreeItem(IHitTestTarget target, IColorable colorable);

        /// <summary>
        /// Subclasses return the path of the given item under the update transform; it is used for
        /// invalidation of the outer node and for clipping of the inside container.
        /// </summary>
        internal abstract GraphicsPath GetClippingPath(IMaskable borderTreeItem, UpdateEventArgs e);

        /// <summary>
        /// Raises StyleChanged with this border as sender; does nothing when there are no
        /// subscribers.
        /// </summary>
        protected void OnStyleChanged(EventArgs e)
        {
            if (m_styleEvent != null)
            {
                m_styleEvent(this, e);
            }
        }

        /// <summary>
        /// Accessors are synchronized on the instance, so adding and removing handlers from several
        /// threads do not lose updates to the delegate.
        /// </summary>
        internal event EventHandler StyleChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                m_styleEvent += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                m_styleEvent -= value;
            }
        }

        private bool IsAliasedEdgeEnabled
        {
            get { return false; }
        }

        #region Public Interfaces

        #region referenced in doc "BorderClasses.xml"
        /// <summary>
        /// Gets or sets whether to apply a glare effect on the border.
        /// </summary>
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [EldevexDescription("Border.Glare")]
        [NotifyParentProperty(true), DefaultValue(c_defaultGlare)]
        public bool Glare
        {
            // Returns the stored flag; Properties does not change what the getter returns.
            get
            {
                return m_glare;
            }
            set
            {
                // Properties.Set marks the slot as set and returns the value to store; the gauge
                // is then invalidated so the glare node is rebuilt.
                m_glare = Properties.Set(value, PropertyIndex.Glare);
                InvalidateGauge();
            }
        }

        /// <summary>
        /// Gets or sets whether to apply the inside effects on the border.
        /// </summary>
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [EldevexDescription("Border.InsideEffects")]
        [NotifyParentProperty(true), DefaultValue(s_defaultInsideEffects)]
        public bool InsideEffects
        {
            get { return m_insideEffects; }
            set
            {
                // Changing this alters which masks the inner border item gets the next time the
                // gauge updates.
                m_insideEffects = Properties.Set(value, PropertyIndex.InsideEffects);
                InvalidateGauge();
            }
        }

        /// <summary>
        /// The border's main color comes from the palette entry for the outside border.
        /// </summary>
        internal override PaletteMappingTarget PaletteTarget
        {
            get
            {
                return PaletteMappingTarget.OutsideBorder;
            }
        }

        /// <summary>
        /// Gets or sets the main inside color of the border.
        /// </summary>
        /// <example>
        /// <para>The following code example shows how to change the Inside color of a round border.</para>
        /// <code>
        /// using System.Drawing;
        /// using DravoTec.WinForms.Gauge;
        ///  
        /// public class Sample
        /// {
        ///   public void Example()
        ///   {
        ///     // we assume that the gauge1 has been defined earlier
        ///     RoundGauge roundGauge = new RoundGauge(this.gauge1);
        ///     if(roundGauge != null)
        ///     {
        ///       roundGauge.RoundBorder.InsideColor = Color.Blue;
        ///     }
        ///   }
        /// }
        /// </code>
        /// </example>
        [System.ComponentModel.TypeConverter(typeof(DravoTec.WinForms.Gauge.Designer.AutoColorTypeConverter))]
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [EldevexDescription("Border.InsideColor")]
        [NotifyParentProperty(true)]
        public Color InsideColor
        {
            get
            {
                // The explicit color is used only when it is non-empty and marked as set;
                // otherwise the gauge palette supplies the InsideBorder color, so assigning
                // Color.Empty makes the getter return the palette color.
                if ((m_insideColor != Color.Empty) && Properties.IsSet(PropertyIndex.InsideColor))
                {
                    return m_insideColor;
                }
                else
                {
                    return m_gauge.GetPaletteColor(PaletteMappingTarget.InsideBorder);
                }
            }
            set
            {
                // Assigning Color.Empty stores Empty, so the getter goes back to the palette.
                m_insideColor = Properties.Set(value, PropertyIndex.InsideColor);
                InvalidateGauge();
            }
        }

        /// <summary>
        /// Gets or sets the alternate inside color of the border.
        /// </summary>
        /// <example>
        /// <para>The following code example shows how to change the alternate inside color of a flat border.</para>
        /// <code>
        /// using System.Drawing;
        /// using DravoTec.WinForms.Gauge;
        ///  
        /// public class Sample
        /// {
        ///   public void Example()
        ///   {
        ///     // we assume that the gauge1 has been defined earlier
        ///     FlatGauge flatGauge = new FlatGauge(this.gauge1);
        ///     if(flatGauge != null)
        ///     {
        ///       flatGauge.FlatBorder.AlternateInsideColor = Color.Blue;
        ///     }
        ///   }
        /// }
        /// </code>
        /// </example>
        [System.ComponentModel.TypeConverter(typeof(DravoTec.WinForms.Gauge.Designer.AutoColorTypeConverter))]
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [EldevexDescription("Border.AlternateInsideColor")]
        [NotifyParentProperty(true)]
        public Color AlternateInsideColor
        {
            get
            {
                // Same rule as InsideColor, falling back to the AlternateInsideBorder palette
                // entry.
                if ((m_alternateInsideColor != Color.Empty) && Properties.IsSet(PropertyIndex.AlternateInsideColor))
                {
                    return m_alternateInsideColor;
                }
                else
                {
                    return m_gauge.GetPaletteColor(PaletteMappingTarget.AlternateInsideBorder);
                }
            }
            set
            {
                m_alternateInsideColor = Properties.Set(value, PropertyIndex.AlternateInsideColor);
                InvalidateGauge();
            }
        }



        #endregion // referenced in doc "BorderClasses.xml"
        #endregion // Public Interfaces


        #region ISupportSeveralColors Members

        /// <summary>
        /// Parallel to Masks: the color at each index is applied to the mask at the same index, so
        /// both arrays must keep the same order and length.
        /// </summary>
        Color[] ISupportSeveralColors.AppliedColors
        {
            get
            {
                // AppliedColorImpl comes first, matching MaskTypes.Color as the first entry of
                // Masks.
                return new Color[] {
					AppliedColorImpl,
					InsideColor,
					AlternateInsideColor
				};
            }
        }

        MaskTypes[] ISupportSeveralColors.Masks
        {
            get
            {
                return new MaskTypes[] {
					MaskTypes.Color,
					MaskTypes.InsideColor,
					MaskTypes.AlternateInsideColor
				};
            }
        }

        #endregion

        /// <summary>
        /// Node where the gauge's inside items are placed so that the inner border clip and the
        /// size test apply to them.
        /// </summary>
        internal GraphicalNode InsideItemsNode
        {
            get
            {
                return m_insideItemsNode;
            }
        }

        /// <summary>
        /// Created on first access and then reused; the constructor reads it, so the instance
        /// exists once construction finishes.
        /// </summary>
        internal Glare GlareElement
        {
            get
            {
                if (m_glareElement == null)
                {
                    m_glareElement = new Glare();
                }
                return m_glareElement;
            }
        }

        /// <summary>
        /// Subclasses return the shape metadata that rendering reads through
        /// IRenderingBorder.MetaData.
        /// </summary>
        internal abstract IMetaDataBorder GetLibraryItem();

        #region Serializable

        #region visible properties

        /// <summary>
        /// Used by the Reset methods so each reset triggers a redraw.
        /// </summary>
        void Repaint()
        {
            InvalidateGauge();
        }

        #endregion // visible properties

        /// <summary>
        /// Checks only the stored field, so it reports a palette color whenever the field is Empty,
        /// whatever the set state.
        /// </summary>
        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsPaletteInsideColor()
        {
            return (m_insideColor == Color.Empty);
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool IsPaletteAlternateInsideColor()
        {
            return (m_alternateInsideColor == Color.Empty);
        }

        /// <summary>
        /// No nested property managers exist for a border.
        /// </summary>
        SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            // null returned if no nested containers (avoids an allocation)
            return null;
        }

        [SuppressMessage("Microsoft.Portability", "CA1901:PInvokeDeclarationsShouldBePortable", MessageId = "3",
          Justification = "CLS compliance not tested")]
        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(
          System.IO.BinaryWriter savedPropertyManagers,
          int level, int index, bool reverseOperations,
          out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            // Saves this border's manager at the given level and index, then lets the base save at
            // the next level with index 0. RestorePropertyManagers reads them back at the same
            // positions, so both methods must use the same levels.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations,
              out isAnyPropertySet, out isAnyPropertyDirty);
            // The out flags combine the base result with this manager's own state, so any set or
            // dirty property at either level is reported.
            isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
            isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
        }

        [SuppressMessage("Microsoft.Portability", "CA1901:PInvokeDeclarationsShouldBePortable", MessageId = "3",
          Justification = "CLS compliance not tested")]
        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(
          System.IO.BinaryReader savedPropertyManagers,
          int level, int index, bool reverseOperations)
        {
            // Restores in the same order and at the same positions that ResolveNestedProperties
            // used when saving.
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }

        /// <summary>
        /// Clears dirty state in the base and then in this border's own manager, so both levels are
        /// reset.
        /// </summary>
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


        [SuppressMessage("Microsoft.Portability", "CA1901:PInvokeDeclarationsShouldBePortable", MessageId = "3",
          Justification = "CLS compliance not tested")]
        [CLSCompliant(false)]
        // base.Write called always (not within custom serialization mode)
        protected override void Save(SysaVo.WinForms.Internal.IPersistWriter writer)
        {
            // Base state and the manager state are written before the individual values; Load
            // reads them in the same order, and the property names must match the ones used there.
            base.Save(writer);

            Properties.Save(writer);
            SysaVo.WinForms.Internal.PersistableStyle writerStyle = writer.Style;
            // Each value is written only when the manager says it should be, so unset properties
            // are left out of the stream.
            if (Properties.ShouldSerialize(writer, PropertyIndex.Glare))
            {
                writer.Write("Glare", m_glare);
            }
            if (Properties.ShouldSerialize(writer, PropertyIndex.InsideEffects))
            {
                writer.Write("InsideEffects", m_insideEffects);
            }
            if (Properties.ShouldSerialize(writer, PropertyIndex.InsideColor))
            {
                // The raw field is written, not the InsideColor getter, so an unset color stays
                // Empty instead of becoming the current palette color.
                writer.Write("InsideColor", m_insideColor);
            }
            if (Properties.ShouldSerialize(writer, PropertyIndex.AlternateInsideColor))
            {
                writer.Write("AlternateInsideColor", m_alternateInsideColor);
            }
        }

        [SuppressMessage("Microsoft.Portability", "CA1901:PInvokeDeclarationsShouldBePortable", MessageId = "3",
          Justification = "CLS compliance not tested")]
        [CLSCompliant(false)]
        // base.Read called always (not within custom serialization mode)
        protected override void Load(SysaVo.WinForms.Internal.IPersistReader reader)
        {
            // Mirrors Save: base state, then the manager, then each property in the same order.
            base.Load(reader);

            Properties.Load(reader);
            SysaVo.WinForms.Internal.PersistableStyle readerStyle = reader.Style;
            bool readCompactly = ((readerStyle & SysaVo.WinForms.Internal.PersistableStyle.Compact) == 0);
            bool read = false;
            // Reads the value when the manager says it was serialized and stores it through Set,
            // so the slot is marked as set again.
            if (Properties.ShouldSerialize(reader, PropertyIndex.Glare))
            {
                bool value = false;
                if (read = reader.Read("Glare", ref value))
                {
                    m_glare = Properties.Set(value, PropertyIndex.Glare);
                }
            }
            // When readCompactly is true and the value was not read, the property is reset to its
            // default.
            if (readCompactly && !read)
            {
                ResetGlare();
            }

            // The read flag is cleared before each property, so the result for one property does
            // not affect the next.
            read = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.InsideEffects))
            {
                bool value = default(bool);
                if (read = reader.Read("InsideEffects", ref value))
                {
                    m_insideEffects = Properties.Set(value, PropertyIndex.InsideEffects);
                }
            }
            if (readCompactly && !read)
            {
                ResetInsideEffects();
            }

            read = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.InsideColor))
            {
                Color value = default(Color);
                if (read = reader.Read("InsideColor", ref value))
                {
                    m_insideColor = Properties.Set(value, PropertyIndex.InsideColor);
                }
            }
            if (readCompactly && !read)
            {
                ResetInsideColor();
            }

            read = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.AlternateInsideColor))
            {
                Color value = default(Color);
                if (read = reader.Read("AlternateInsideColor", ref value))
                {
                    m_alternateInsideColor = Properties.Set(value, PropertyIndex.AlternateInsideColor);
                }
            }
            if (readCompactly && !read)
            {
                ResetAlternateInsideColor();
            }
        }

        #region Glare Property

        [System.Reflection.Obfuscation]
        // For the component designer serialization and deserialization
        // (overloaded by the DesignPropertyGridGate that is real implementation in design mode)
        private bool ShouldSerializeGlare()
        {
            return Properties.IsSet(PropertyIndex.Glare);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetGlare()
        {
            m_glare = Properties.Reset(PropertyIndex.Glare, false);
            Repaint();
        }

        #endregion // Glare Property

        #region InsideEffects Property
        [System.Reflection.Obfuscation]
        private bool ShouldSerializeInsideEffects()
        {
            return Properties.IsSet(PropertyIndex.InsideEffects);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetInsideEffects()
        {
            m_insideEffects = Properties.Reset(PropertyIndex.InsideEffects, true);
            Repaint();
        }
        #endregion // InsideEffects Property

        #region InsideColor Property
        [System.Reflection.Obfuscation]
        private bool ShouldSerializeInsideColor()
        {
            return Properties.IsSet(PropertyIndex.InsideColor);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetInsideColor()
        {
            m_insideColor = Properties.Reset(PropertyIndex.InsideColor, Color.Empty);
            Repaint();
        }
        #endregion // InsideColor Property

        #region AlternateInsideColor Property
        [System.Reflection.Obfuscation]
        private bool ShouldSerializeAlternateInsideColor()
        {
            return Properties.IsSet(PropertyIndex.AlternateInsideColor);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetAlternateInsideColor()
        {
            m_alternateInsideColor = Properties.Reset(PropertyIndex.AlternateInsideColor, Color.Empty);
            Repaint();
        }
        #endregion // AlternateInsideColor Property
        #endregion
    }
}
