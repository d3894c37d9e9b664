/*
 * Lays out a list of styles as a grid of preview cells for designer style pickers, draws the grid
 * through a graphical tree and tracks which cell the mouse is over. Styles are added first. Each
 * paint runs the tree's update, which rebuilds the root node's children from the current first
 * row, and then draws. Cell geometry comes from the style editor attribute (column count and
 * height-to-width ratio), in units where the grid is one unit wide. The selected style, the
 * current row and the set of visible rendering options are shared state. Changing the row or the
 * hovered style invalidates the tree so the next paint rebuilds the cells, and the option service,
 * when configured, turns the options into masks on each preview.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.VectorialEngine;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Designer
{
    /// <summary>
    /// Provides utility functions to help gauge-component designers to choose some styles.
    /// </summary>
    internal class StyleEditorService : IStyleEditorService
    {
        #region RootNode

        /// <summary>
        /// Root of the drawn grid; rootNode_Update discards and recreates its children on each tree
        /// update.
        /// </summary>
        private GraphicalNode m_rootNode;
        /// <summary>
        /// Tree built in the constructor over m_rootNode; its rendering system's context size gives
        /// the pixel dimensions used by SubPanelSize and by the visible-height limit in
        /// rootNode_Update.
        /// </summary>
        private GraphicalTree m_tree;
        /// <summary>
        /// Rebuilds one node per style from m_currentRow onward, each holding a background leaf and
        /// a preview leaf. Cells are 1/Columns wide and ratio times that tall, so 2 columns at
        /// ratio 1 give 0.5 by 0.5 cells. Rows advance in negative Y: the third style (column 0,
        /// row 1) with current row 0 sits at (0, -0.5). The loop stops after adding the first cell
        /// whose row offset times cell height exceeds the context's height/width ratio. For a 200
        /// by 300 pixel context the limit is 1.5, which row offset 4 (2.0) passes.
        /// </summary>
        private void rootNode_Update(object sender, UpdateEventArgs e)
        {
            // Clearing first keeps cells from an earlier row offset or selection out of the tree.
            m_rootNode.Items.Clear();
            int columnIndex = 0, rowIndex = 0;

            float width = (float)1 / m_attribute.Columns;
            SizeF size = new SizeF(width,
                m_attribute.SvgRatioBetweenHeightAndWidth * width);

            foreach (IStyle style in m_styles)
            {
                // The cell position comes from the style's place in m_styles, found by a fresh
                // scan in GetIndexes for each style.
                GetIndexes(style, out columnIndex, out rowIndex);
                // Rows scrolled above the current row get no node.
                if (rowIndex >= m_currentRow)
                {
                    GraphicalNode node = new GraphicalNode();
                    m_rootNode.Items.Add(node);
                    node.Offset = new PointF(size.Width * columnIndex, -size.Height * (rowIndex - m_currentRow));

                    // leaf selection.
                    GraphicalLeaf backLeaf;
                    // Selection is matched by ToString text, so a different instance with the same
                    // text is also highlighted.
                    if (m_selectedStyle != null && m_selectedStyle.ToString() == style.ToString())
                        backLeaf = new SelectedBackgroundLeaf(style, size, (IElement)m_colorable);
                    else
                        backLeaf = new BaseSelectedBackgroundLeaf(style, size, (IElement)m_colorable);
                    node.Items.Add(backLeaf);

                    // style leaf creation.
                    StyleCategoryService styleCategoryService = new StyleCategoryService(style.GetType());
                    GraphicalTreeItem styleLeaf;
                    // Styles the category service reports as none get a placeholder glyph instead
                    // of loaded metadata; the others go through LoadStyle, which throws when no
                    // loader method matches.
                    if (styleCategoryService.IsNoneStyle(style.ToString()))
                        styleLeaf = new NoStyleLeaf(style, size);
                    else
                        styleLeaf = new StyleLeaf(LoadStyle(style), style, size, this);
                    node.Items.Add(styleLeaf);

                    // save memory for big lists.
                    if ((rowIndex - m_currentRow) * size.Height > (float)m_tree.RenderingSystem.ContextSize.Height / (float)m_tree.RenderingSystem.ContextSize.Width)
                        break;
                }
            }
        }
        #endregion

        #region Constructor

        /// <summary>
        /// Styles in insertion order; this order decides each style's column and row.
        /// </summary>
        private readonly ArrayList m_styles;
        private readonly IColorable m_colorable;
        /// <summary>
        /// Never null after construction, because a null argument is replaced by
        /// DefaultStyleEditorAttribute.
        /// </summary>
        private readonly IStyleEditorAttribute m_attribute;
        /// <summary>
        /// Names of the rendering options currently shown; starts as every option the attribute
        /// lists and is edited by SetOptionVisibility.
        /// </summary>
        private readonly StringCollection m_visibleOptions;

        /// <summary>
        /// Initiates a new instance of the <see cref="StyleEditorService"/> class.
        /// </summary>
        /// <param name="parentControl">The control we will draw inthe style buttons.</param>
        /// <param name="attribute">Styles attribute.</param>
        /// <param name="colorable">The colorable which context license is retrieved from.</param>
        public StyleEditorService(Control parentControl, IStyleEditorAttribute attribute, IColorable colorable)
        {
            m_styles = new ArrayList();
            m_colorable = colorable;
            m_attribute = attribute == null ? new DefaultStyleEditorAttribute() : attribute;
            m_currentRow = 0;

            m_visibleOptions = new StringCollection();
            m_visibleOptions.AddRange(m_attribute.RenderingOptions);

            m_rootNode = new GraphicalNode();
            // The handler is attached before the tree is built, so each tree update rebuilds the
            // grid.
            m_rootNode.Update += new UpdateEventHandler(rootNode_Update);

            ContextRenderingSystem renderingSystem =
                new ContextRenderingSystem(new DefaultRenderingSystemFactory(),
                new WinFormsRenderingContext(parentControl, null));

            GaugeLayers layers = new GaugeLayers();
            GraphicalLayerRootNode rootLayer = new GraphicalLayerRootNode(GaugeLayerType.Background);
            rootLayer.Add(m_rootNode);
            layers.Add(rootLayer);

            // m_rootNode is both the child of the background layer and the tree's root.
            m_tree = new GraphicalTree(renderingSystem, m_rootNode, layers);
        }
        #endregion

        #region Option support

        /// <summary>
        /// Returns null unless the attribute names a non-empty service and lists at least one
        /// option. Otherwise it asks the colorable's gauge service provider for an option service
        /// parametrized by that name, which requires the colorable to be an
        /// IGaugeServiceProviderContainer.
        /// </summary>
        private IRenderingOptionService GetOptionService()
        {
            if (m_attribute.RenderingOptionServiceName != null && m_attribute.RenderingOptionServiceName != string.Empty
                 && m_attribute.RenderingOptions.Length != 0)
                return (IRenderingOptionService)((IGaugeServiceProvider)((IGaugeServiceProviderContainer)m_colorable).GetProvider())
                    .GetParametrizedService(typeof(IRenderingOptionService), new object[] { m_attribute.RenderingOptionServiceName });
            return null;
        }
        #endregion

        #region IStyleEditorService Members

        void IStyleEditorService.AddStyle(object style)
        {
            m_styles.Add(style);
        }

        /// <summary>
        /// Loads the metadata of each non-none style up front; the returned metadata is not kept,
        /// and rootNode_Update loads again for each cell.
        /// </summary>
        void IStyleEditorService.LoadStyles()
        {
            foreach (IStyle style in m_styles)
            {
                StyleCategoryService service = new StyleCategoryService(style.GetType());
                if (!service.IsNoneStyle(style.Name))
                    LoadStyle(style);
            }
        }

        string IStyleEditorService.StylePerformanceContext
        {
            get
            {
                // With no option service configured the context is null.
                IRenderingOptionService service = GetOptionService();
                if (service == null)
                    return null;
                return service.GetStylePerformanceContextFromRenderingOptions(m_visibleOptions);
            }
        }

        /// <summary>
        /// Finds a non-public instance method of ResourceLibrary whose first parameter type is
        /// exactly the style's runtime type, invokes it on ResourceLibrary.Current, calls Load on
        /// the result and returns it. A one-parameter method gets just the style. A two-parameter
        /// method whose second parameter is StyleTargetTypes also gets the target type of the
        /// related gauge. Other candidates, including three-parameter ones, are skipped, and if
        /// none fits an InvalidOperationException is thrown.
        /// </summary>
        private IMetaData LoadStyle(IStyle style)
        {
            IMetaData element = null;
            foreach (MethodInfo func in typeof(ResourceLibrary).GetMethods(BindingFlags.NonPublic | BindingFlags.Instance))
            {
                if (!func.IsStatic && func.GetParameters().Length <= 3 && func.GetParameters().Length >= 1
                    && func.GetParameters()[0].ParameterType == style.GetType())
                {
                    if (func.GetParameters().Length == 2 && func.GetParameters()[1].ParameterType == typeof(StyleTargetTypes))
                        element = (IMetaData)func.Invoke(ResourceLibrary.Current, new object[]
                        {
                            style, GaugeUtils.GetTargetType(this.RelatedGauge.GetType())
                        });
                    else if (func.GetParameters().Length == 1)
                        element = (IMetaData)func.Invoke(ResourceLibrary.Current, new object[] { style });
                    else
                        continue;
                    element.Load();
                    return element;
                }
            }
            throw new InvalidOperationException("The meta-data was not found.");
        }

        /// <summary>
        /// Fallback attribute used when the constructor receives null: two columns, square cells,
        /// no option service name and an empty option list.
        /// </summary>
        class DefaultStyleEditorAttribute : IStyleEditorAttribute
        {
            string IStyleEditorAttribute.RenderingOptionServiceName
            {
                get { return null; }
            }

            int IStyleEditorAttribute.Columns
            {
                get { return 2; }
            }

            float IStyleEditorAttribute.SvgRatioBetweenHeightAndWidth
            {
                get { return 1F; }
            }

            string[] IStyleEditorAttribute.RenderingOptions
            {
                get { return new string[0]; }
            }

            int IStyleEditorAttribute.DisplayedRows
            {
                get { throw new NotImplementedException(); }
            }
        }

        /// <summary>
        /// Picks black or white text to contrast with BackColor, or with its shifted highlight
        /// color when highlight is set. On the brightness scale whose midpoint is 127.5, a back
        /// color of brightness 200 gives black normally, but highlighted it shifts to 72.5 and
        /// gives white.
        /// </summary>
        public Color FontColor(bool highlight)
        {
            HSBColor hsv;
            if (highlight)
                hsv = SelectedBackgroundLeaf.MatchedBackColor(this.BackColor);
            else
                hsv = HSBColor.FromColor(this.BackColor);
            if (hsv.B >= 153)
                return Color.Black;
            return Color.White;
        }

        /// <summary>
        /// When the gauge border is visible and the colorable is not itself a Border, returns the
        /// border's inside color, or its alternate inside color when the inside color is empty;
        /// otherwise returns the gauge's back color. The colorable must be an IElement.
        /// </summary>
        public Color BackColor
        {
            get
            {
                IElement element = m_colorable as IElement;
                if (element.RelatedGauge.GetBorder().Visible && !typeof(DravoTec.WinForms.Gauge.Border).IsAssignableFrom(element.GetType()))
                    return element.RelatedGauge.GetBorder().InsideColor.IsEmpty ?
                        element.RelatedGauge.GetBorder().AlternateInsideColor : element.RelatedGauge.GetBorder().InsideColor;
                else
                    return element.RelatedGauge.BackColor;
            }
        }

        /// <summary>
        /// Computes a style's grid cell from its position in m_styles, wrapping to a new row every
        /// Columns entries. With 3 columns the fifth style (index 4) gives column 1, row 1. A style
        /// missing from the list gets the cell just past the last one. Matching uses Equals and
        /// scans from the start on each call.
        /// </summary>
        public void GetIndexes(object style, out int columnIndex, out int rowIndex)
        {
            columnIndex = 0;
            rowIndex = 0;
            foreach (IStyle loopStyle in m_styles)
            {
                if (style.Equals(loopStyle))
                    break;
                ++columnIndex;
                if (columnIndex == m_attribute.Columns)
                {
                    columnIndex = 0;
                    ++rowIndex;
                }
            }
        }

        void IStyleEditorService.OnPaint(Graphics graphics)
        {
            try
            {
                IGraphicsEx g = new GraphicsEx(graphics);
                // Update runs before Draw so that the rebuilt cells, with the current row and
                // selection, are what gets drawn.
                m_tree.Update(g);
                m_tree.Draw(g);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        bool IStyleEditorService.ContainsStyle(object style)
        {
            return m_styles.Contains(style);
        }

        void IStyleEditorService.InvalidateTree()
        {
            m_tree.Invalidate(null);
        }

        private int m_currentRow;
        /// <summary>
        /// Only the upper bound is clamped, to the last row, and setting the value invalidates the
        /// tree so the next paint rebuilds from that row. With 5 styles in 2 columns a value of 7
        /// becomes 2; with no styles RowCount is 0, so any value is stored as -1.
        /// </summary>
        int IStyleEditorService.CurrentRow
        {
            get { return m_currentRow; }
            set
            {
                m_currentRow = Math.Min(value, this.RowCount - 1);
                m_tree.Invalidate(null);
            }
        }

        /// <summary>
        /// Ceiling of the style count over the column count: 5 styles in 2 columns give 2 + 1 = 3
        /// rows, and 4 styles give 2.
        /// </summary>
        public int RowCount
        {
            get
            {
                return m_styles.Count / m_attribute.Columns +
                    (m_styles.Count % m_attribute.Columns == 0 ? 0 : 1);
            }
        }

        /// <summary>
        /// Dimension of panels for the subpanels.
        /// </summary>
        Size IStyleEditorService.SubPanelSize
        {
            get
            {
                // Pixel size of one cell is the context width split evenly among the columns, with
                // the height set by the attribute's ratio and both values truncated. A
                // 301-pixel-wide context with 2 columns and ratio 1.5 gives 150 by 225 (from 150.5
                // and 225.75).
                float width = (float)m_tree.RenderingSystem.ContextSize.Width / (float)m_attribute.Columns;
                float height = width * m_attribute.SvgRatioBetweenHeightAndWidth;
                return new Size((int)width, (int)height);
            }
        }

        /// <summary>
        /// Adds or removes the option from the visible set without duplicates, forwards the change
        /// to the option service and notifies the designer that the related gauge changed. It
        /// requires a configured option service, since GetOptionService returns null otherwise.
        /// </summary>
        void IStyleEditorService.SetOptionVisibility(string option, bool visibility)
        {
            if (visibility && !m_visibleOptions.Contains(option))
                m_visibleOptions.Add(option);
            else if (!visibility)
                m_visibleOptions.Remove(option);
            this.GetOptionService().SetOption(option, visibility);
            ShareUtils.NotifyComponentChange(this.RelatedGauge);
        }

        private BaseGauge RelatedGauge
        {
            get { return ((IElement)(IColorable)m_colorable).RelatedGauge; }
        }

        private IStyle m_selectedStyle;
        /// <summary>
        /// Only IStyle values are accepted; any other value, including null, raises
        /// ArgumentException. OnMouseMove, by contrast, may set the field to null.
        /// </summary>
        public object SelectedStyle
        {
            get
            {
                return m_selectedStyle;
            }
            set
            {
                if (!(value is IStyle))
                    throw new ArgumentException("The value is not a style.", "value");
                m_selectedStyle = (IStyle)value;
            }
        }

        /// <summary>
        /// Hit-tests the point and takes the top target of the resulting stack as the hovered
        /// style, or null when nothing is hit. The tree is invalidated when the hovered style
        /// differs from the stored one, and also on each move while the stored one is null.
        /// </summary>
        void IStyleEditorService.OnMouseMove(Point pt)
        {
            HitTestTargetStack stack = m_tree.FindLeaf(pt).CreateStack(null);
            IStyle newSelection;
            if (stack.Count != 0)
            {
                StyleHitZoneTarget target = (StyleHitZoneTarget)stack.Peek();
                newSelection = target.Style;
            }
            else
                newSelection = null;
            if (m_selectedStyle == null || !m_selectedStyle.Equals(newSelection))
            {
                m_selectedStyle = newSelection;
                m_tree.Invalidate(null);
            }
        }

        /// <summary>
        /// Hit-test target that carries a cell's style so that a hit maps back to it; the displayed
        /// tooltip is the style's name.
        /// </summary>
        class StyleHitZoneTarget : IHitTestTarget, IElement, IGaugeServiceProviderContainer
        {
            public StyleHitZoneTarget(IStyle style)
            {
                m_style = style;
            }

            string IHitTestTarget.DisplayedToolTip
            {
                get { return m_style.Name; }
            }

            string IHitTestTarget.ToolTip
            {
                get { throw new NotImplementedException(); }
                set { throw new NotImplementedException(); }
            }

            private readonly IStyle m_style;
            public IStyle Style
            {
                get { return m_style; }
            }


            BaseGauge IElement.RelatedGauge
            {
                get { throw new NotImplementedException(); }
            }

            void IElement.InvalidateGauge()
            {
                throw new NotImplementedException();
            }

            object IGaugeServiceProviderContainer.GetProvider()
            {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Leaf for an unselected cell. Its rectangle runs from (0, -height) with the cell's size
        /// and serves as the hit-test path, and a thin outline is drawn after the content.
        /// </summary>
        class BaseSelectedBackgroundLeaf : GraphicalLeaf
        {
            public BaseSelectedBackgroundLeaf(IStyle style, SizeF size, IElement element) : base(new StyleEditorService.StyleHitZoneTarget(style))
            {
                m_element = element;
                m_border = new RectangleF(new PointF(0, -size.Height), size);
                m_path = new System.Drawing.Drawing2D.GraphicsPath();
                m_path.AddRectangle(this.Border);
            }

            protected RectangleF Border
            {
                get { return m_border; }
            }

            private readonly IElement m_element;
            private readonly RectangleF m_border;
            private readonly System.Drawing.Drawing2D.GraphicsPath m_path;

            /// <summary>
            /// Moves brightness by half the scale toward the opposite half so the result contrasts
            /// with the input, keeping hue and saturation. Brightness 40 becomes 167.5, 200 becomes
            /// 72.5, and exactly 127.5 becomes 255.
            /// </summary>
            public static HSBColor MatchedBackColor(HSBColor controlBackColor)
            {
                HSBColor newColor = new HSBColor(controlBackColor.H,
                    controlBackColor.S, controlBackColor.B + (controlBackColor.B <= 127.5F ? 1 : -1) * 127.5F);
                return newColor;
            }

            public static HSBColor MatchedBackColor(Color controlBackColor)
            {
                return MatchedBackColor(HSBColor.FromColor(controlBackColor));
            }

            public override System.Drawing.Drawing2D.GraphicsPath[] HitTestPaths
            {
                get { return new[] { m_path }; }
            }

            public override void Dispose()
            {
                m_path.Dispose();
                base.Dispose();
            }

            protected HSBColor BackColor
            {
                get
                {
                    return MatchedBackColor(m_element.RelatedGauge.BackColor);
                }
            }

            /// <summary>
            /// The outline color is the gauge's matched back color with its brightness reduced by
            /// 10% and floored at 0, so a matched brightness of 72.5 gives 65.25. Pen width 0.005
            /// is in grid units, where the whole grid is one unit wide.
            /// </summary>
            protected override void PostDraw(IGraphicsEx g)
            {
                HSBColor dark = this.BackColor;
                HSBColor diminished = new HSBColor(
                    dark.H, this.BackColor.S, Math.Max(this.BackColor.B - this.BackColor.B * 0.1F, 0));
                using (Pen pen = new Pen(diminished.Color, 0.005F))
                    g.PaintRectangle(null, pen, this.Border.X, this.Border.Y, this.Border.Width, this.Border.Height);
            }
        }

        /// <summary>
        /// Leaf for the selected cell: fills the cell with the matched back color, inset by c_gap
        /// on each side, then draws the base outline on top.
        /// </summary>
        class SelectedBackgroundLeaf : BaseSelectedBackgroundLeaf
        {
            public SelectedBackgroundLeaf(IStyle style, SizeF size, IElement element)
                : base(style, size, element)
            { }

            /// <summary>
            /// Inset in grid units; a 0.5 by 0.5 cell gets a 0.484 by 0.484 fill.
            /// </summary>
            const float c_gap = 0.008F;
            protected override void PostDraw(IGraphicsEx g)
            {
                using (Brush brush = new SolidBrush(this.BackColor.Color))
                    g.PaintRectangle(brush, null, this.Border.X + c_gap, this.Border.Y + c_gap,
                        this.Border.Width - c_gap * 2F, this.Border.Height - c_gap * 2F);
                base.PostDraw(g);
            }
        }

        class NoStyleLeaf : GraphicalLeaf
        {
            public NoStyleLeaf(IStyle style, SizeF size)
                : base(new StyleEditorService.StyleHitZoneTarget(style))
            {
                m_rect = new RectangleF(new PointF(0, -size.Height), size);
                m_path = new System.Drawing.Drawing2D.GraphicsPath();
                m_path.AddRectangle(m_rect);
            }

            public override System.Drawing.Drawing2D.GraphicsPath[] HitTestPaths
            {
                get { return new[] { m_path }; }
            }

            public override void Dispose()
            {
                m_path.Dispose();
                base.Dispose();
            }

            protected override void PostDraw(IGraphicsEx g)
            {
                // Fits the none glyph in a square 80% of the cell width, centered vertically. A
                // 0.5 by 0.5 cell gives a 0.05 margin and a 0.4 by 0.4 square at (0.05, -0.45). In
                // a cell shorter than that square the centering is negative and the square extends
                // past the cell.
                float innerMargin = m_rect.Width * 0.1F;
                float verticalCentering = (m_rect.Height - (m_rect.Width - 2 * innerMargin)) / 2;
                RectangleF totalRect = new RectangleF(
                    new PointF(m_rect.X + innerMargin, m_rect.Y + verticalCentering),
                    new SizeF(m_rect.Width - innerMargin * 2, m_rect.Height - verticalCentering * 2));
                GaugeUtils.DrawNoneStyle(g, totalRect, 0.01F);
            }

            private readonly RectangleF m_rect;
            private readonly System.Drawing.Drawing2D.GraphicsPath m_path;
        }

        /// <summary>
        /// Preview node whose children are rebuilt on each update from its metadata; Gap, 5% of the
        /// cell width, keeps the image off the cell edges.
        /// </summary>
        class StyleLeaf : GraphicalNode
        {
            public StyleLeaf(IMetaData libraryItem, IStyle style, SizeF size, StyleEditorService service)
            {
                m_size = size;
                m_service = service;
                m_metaData = libraryItem;
                m_style = style;
            }

            private float Gap
            {
                get { return 0.05F * m_size.Width; }
            }

            /// <summary>
            /// Single-image metadata becomes an image leaf taken from the update cache and centered
            /// in the cell with Gap as its margin. Composite metadata becomes a CompositeImageLeaf
            /// laid out by the configuration below and offset by minus half the cell height, to the
            /// middle of the cell's vertical span. The root leaf then gets one mask per attribute
            /// option, visible only when the option is in the visible set, which requires the root
            /// leaf to be IMaskable.
            /// </summary>
            public override void OnUpdate(UpdateEventArgs e)
            {
                this.Items.Clear();

                // get the root leaf that contains the image.
                StyleHitZoneTarget target = new StyleHitZoneTarget(m_style);
                IGraphicalTreeItem rootLeaf;
                if (m_metaData is MetaDataNonComposite)
                {
                    CachedImage image = e.Cache[((MetaDataNonComposite)m_metaData).Image];
                    ImageLeaf leaf = (ImageLeaf)image.CreateLeaf(target, m_service.m_colorable);
                    rootLeaf = leaf;
                    ImageLeafCenterer centerer = new ImageLeafCenterer(leaf.Dimension, m_size, this.Gap);
                    centerer.AdjustImageLeaf(leaf);
                }
                else
                {
                    MetaDataComposite rootMetaData = (MetaDataComposite)m_metaData;
                    ICompositeImageConfiguration configuration =
                        new StyleLeafCompositeImageConfiguration(this);
                    rootLeaf = new CompositeImageLeaf(target, m_service.m_colorable, rootMetaData, configuration);
                    rootLeaf.Offset = new PointF(0, -m_size.Height / 2);
                }
                this.Items.Add(rootLeaf);

                // adjust the image leaf with "visible" masks to enable rendering options.
                IRenderingOptionService service = m_service.GetOptionService();
                if (service != null)
                    foreach (string option in m_service.m_attribute.RenderingOptions)
                        service.MakeRenderingOptionVisible((IMaskable)rootLeaf, option, m_service.m_visibleOptions.Contains(option));
            }

            /// <summary>
            /// Makes the composite image span from Gap to the cell width minus Gap, using both ends
            /// and covering everything, with no flipping and no clipping from the left.
            /// </summary>
            class StyleLeafCompositeImageConfiguration : ICompositeImageConfiguration
            {
                public StyleLeafCompositeImageConfiguration(StyleLeaf leaf)
                {
                    m_leaf = leaf;
                }

                public float LeftPosition
                {
                    get { return m_leaf.Gap; }
                }

                public float RightPosition
                {
                    get { return m_leaf.m_size.Width - m_leaf.Gap; }
                }

                float ICompositeImageConfiguration.Thickness
                {
                    get
                    {
                        // Thickness comes from the inner rectangle between the gaps, or from the
                        // full cell height when the cell is too short for two gaps. A 0.5 by 0.5
                        // cell gives a gap of 0.025 and a 0.45 by 0.45 rectangle at (0.025,
                        // 0.025).
                        float height = m_leaf.m_size.Height - 2 * m_leaf.Gap;
                        if (height <= 0)
                            height = m_leaf.m_size.Height;
                        return LinearRenderingSystemFactory.ComputeThickness(new RectangleF(
                            new PointF(LeftPosition, m_leaf.Gap),
                            new SizeF(RightPosition - LeftPosition, height)),
                            (MetaDataComposite)m_leaf.m_metaData);
                    }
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
                    get { return FillerCoverage.IncludeAll; }
                }

                Flipping ICompositeImageConfiguration.Flipping
                {
                    get { return Flipping.NoFlip; }
                }

                bool ICompositeImageConfiguration.ClippingFromLeft
                { get { return false; } }

                private StyleLeaf m_leaf;
            }

            private readonly IMetaData m_metaData;
            private readonly IStyle m_style;
            private readonly SizeF m_size;
            private readonly StyleEditorService m_service;
        }

        #endregion

    }
}
