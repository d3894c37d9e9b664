/*
 * Builds a horizontal strip of image leaves between the configured left and right positions, at
 * the configured thickness. The strip has an optional left extremity, center image copies repeated
 * as often as needed, and an optional right extremity. OnUpdate rebuilds the children from scratch
 * on every update. It hands the layout to the nested CompositeImageUpdater, whose two
 * ExtremityAdapters place the end pieces before the center pieces fill the gap, and then replays
 * any recorded mask-visibility settings on the new leaves. When clipped edges are enabled,
 * neighbouring pieces overlap by one device pixel, and each trims that pixel from its inner edge.
 * CompositeImageLeafClippingPathFactory re-runs the same layout on a shrunk configuration to
 * produce a clipping path.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.VectorialEngine;
using DravoTec.WinForms.Gauge.HitDetection;
using System.Collections;


namespace DravoTec.WinForms.Gauge.Tree
{
    internal class CompositeImageLeaf : GraphicalNode, IMaskable
	{
		#region Constructors

        public CompositeImageLeaf(IHitTestTarget descriptive, IColorable colorable, MetaDataComposite composite, ICompositeImageConfiguration config)
		{
            m_composite = composite;
            m_config = config;
            m_clipEdges = true;
            m_target = descriptive;
            m_colorable = colorable;
			m_maskVisibilityOperations = new ArrayList();
		}

		#endregion //Constructors

		#region Methods

        /// <summary>
        /// Only records the request; it takes effect after each rebuild in OnUpdate, when recorded
        /// operations are replayed on every ImageLeaf child in the order they were recorded.
        /// </summary>
        public void SetXOrVisibility(MaskTypes maskType, bool visibility)
        {
            m_maskVisibilityOperations.Add(new CachedMaskVisibilityOperation(maskType, visibility, CachedMaskVisibilityOperation.MaskVisibilityOperationType.XOr));
        }
        
        /// <summary>
        /// Recorded like the XOr variant and replayed in the same sequence, so a later call can
        /// override the effect of an earlier one on the same masks.
        /// </summary>
        public void SetExactVisibility(MaskTypes maskType, bool visibility)
        {
            m_maskVisibilityOperations.Add(new CachedMaskVisibilityOperation(maskType, visibility, CachedMaskVisibilityOperation.MaskVisibilityOperationType.Exact));
        }

        /// <summary>
        /// When false, OnUpdate uses a pixel length of 0, so pieces neither overlap nor get edge
        /// trims, and the solid-rectangle fallback is reached only if the scaled center width is
        /// negative.
        /// </summary>
        public bool ClippedEdgesEnabled
        {
            get
            {
                return m_clipEdges;
            }
            set
            {
                m_clipEdges = value;
            }
        }


        /// <summary>
        /// Each call builds a fresh factory and a new GraphicsPath; border is passed through as a
        /// ratio of the thickness.
        /// </summary>
        public GraphicsPath CreateClippingPath(float border, UpdateEventArgs e)
        {
            CompositeImageLeafClippingPathFactory factory = new CompositeImageLeafClippingPathFactory(m_composite, m_config);
            return factory.CreateClippingPath(border, e);
        }

		#endregion //Methods

		#region Accessors

        private float Length
        {
            get
            {
                return m_config.RightPosition - m_config.LeftPosition;
            }
        }
		#endregion //Accessors

		#region Overrides

        public override void OnUpdate(UpdateEventArgs e)
		{
            // Children are cleared before the visibility check, so a hidden leaf ends with no
            // items and returns without calling base.OnUpdate.
            Items.Clear();
            if (!Visible)
            {
                return;
            }
            float leafPixelLength;
            if (ClippedEdgesEnabled)
            {
                // One device pixel measured in local units under the current transform; the
                // updater uses it as the overlap between adjacent pieces and as the amount trimmed
                // from their inner edges.
                leafPixelLength = ShareUtils.ComputePixelSize(1, e.Transform);
            }
            else
            {
                leafPixelLength = 0f;
            }
            // The dimension only serves the size test below and is disposed when the block ends.
            using (ImageLeafDimension centerImageDimension = new ImageLeafDimension(e.Cache[m_composite.Center]))
            {
                // Compares the center image's width, scaled to the strip thickness, with the
                // critical number of pixels; e.g. a 100×20 image has RelativeHeight 0.4, so at
                // thickness 10 its width is 2·10/0.4 = 50 units.
                if ((centerImageDimension.RelativeWidth * m_config.Thickness) / centerImageDimension.RelativeHeight < leafPixelLength * AssemblySettings.Current.CriticalPixelSize)
                {
                    // Too-narrow center images are replaced by one solid rectangle covering
                    // 0..Length; recorded mask operations are not replayed on it because it is not
                    // an ImageLeaf.
                    Items.Add(new FilledRectangleGraphicalLeaf(new RectangleF(PointF.Empty, new SizeF(Length, m_config.Thickness)), m_target, m_colorable));
                }
                else
                {
                    CompositeImageUpdater compositeUpdater = new CompositeImageUpdater(this, leafPixelLength);
                    compositeUpdater.Update(e);

                    // Replay is needed here because the ImageLeaf children were just recreated and
                    // carry none of the earlier visibility settings.
                    foreach (CachedMaskVisibilityOperation cachedOperation in m_maskVisibilityOperations)
                    {
                        cachedOperation.RunCachedOperation(this);
                    }
                }
            }
            base.OnUpdate(e);;
		}

		#endregion //Overrides

        /// <summary>
        /// Stores one deferred visibility call so it can be re-applied to each generation of child
        /// leaves.
        /// </summary>
        private class CachedMaskVisibilityOperation
        {
            private readonly MaskTypes m_masks;
            private readonly bool m_visibility;
            private readonly MaskVisibilityOperationType m_operationType;
            
            #region Constructors
            
            public CachedMaskVisibilityOperation(MaskTypes masks, bool visibility, MaskVisibilityOperationType operationType)
            {
                m_masks = masks;
                m_visibility = visibility;
                m_operationType = operationType;
            }
            
            #endregion //Constructors

            public enum MaskVisibilityOperationType
            {
                XOr,
                Exact
            }
            
            #region Accessors

            public MaskVisibilityOperationType Type
            {
                get
                {
                    return m_operationType;
                }
            }
            
            #endregion //Accessors

            #region Methods

            /// <summary>
            /// Items that are not ImageLeaf instances, such as the filled rectangle, are skipped.
            /// </summary>
            public void RunCachedOperation(CompositeImageLeaf compositeLeaf)
            {
                if (m_operationType == MaskVisibilityOperationType.XOr)
                {
                    foreach (GraphicalTreeItem item in compositeLeaf.Items)
                    {
                        ImageLeaf imageLeaf = item as ImageLeaf;
                        if (imageLeaf != null)
                        {
                            imageLeaf.SetXOrVisibility(m_masks, m_visibility);
                        }
                    }
                }
                else
                {
                    foreach (GraphicalTreeItem item in compositeLeaf.Items)
                    {
                        ImageLeaf imageLeaf = item as ImageLeaf;
                        if (imageLeaf != null)
                        {
                            imageLeaf.SetExactVisibility(m_masks, m_visibility);
                        }
                    }
                }
            }
            
            #endregion //Methods
        }

		#region CompositeImageUpdater Nested Class
		
		/// <summary>
		/// Lays out the pieces for one update, using the owner's configuration, composite, and
		/// pixel length; its state lives only for that update.
		/// </summary>
		private class CompositeImageUpdater
		{
            private readonly CompositeImageLeaf m_leaf;
            /// <summary>
            /// Overlap and trim amount in local units; 0 disables all edge clipping because
            /// ClipEdges returns at once.
            /// </summary>
            private readonly float m_pixelLength;
            private readonly ExtremityAdapter m_left;
            private readonly ExtremityAdapter m_right;

            #region Constructors			
            public CompositeImageUpdater(CompositeImageLeaf leaf, float pixelLength)
			{
				m_leaf = leaf;
				m_pixelLength = pixelLength;

				m_left = new ExtremityAdapter(this, ExtremityType.Left);
                m_right = new ExtremityAdapter(this, ExtremityType.Right);
            }

			#endregion //Constructors

			#region Accessors



            private IHitTestTarget Target
            {
                get
                {
                    return m_leaf.m_target;
                }
            }

            private IColorable Colorable
            {
                get
                {
                    return m_leaf.m_colorable;
                }
            }

            private ICompositeImageConfiguration Config
            {
                get
                {
                    return m_leaf.m_config;
                }
            }

            private MetaDataComposite Composite
            {
                get
                {
                    return m_leaf.m_composite;
                }
            }

            private float Length
            {
                get
                {
                    return m_leaf.Length;
                }
            }

			#endregion //Accessors

            #region Methods

            private bool ClipEdges(ImageLeaf leaf, EdgeType edge)
            {
                return ClipEdges(leaf, m_pixelLength, edge);
            }

            /// <summary>
            /// Trims length from the selected edges by setting a rectangular clip in the leaf's
            /// local units (world length divided by Size). For example, with Size 5 and
            /// RelativeWidth 2, the drawn width is 10, so trimming 1 from both edges gives width
            /// 2−10 = −8 and a clip 2−0.4 = 1.6 units wide. Returns true only when a clip was set.
            /// </summary>
            private static bool ClipEdges(ImageLeaf leaf, float length, EdgeType edge)
            {
                if (length == 0f)
                {
                    return false;
                }
                float rightEdgeSize = 0f;
                if ((edge & EdgeType.Right) != 0)
                {
                    rightEdgeSize = length;
                }
                float leftEdgeSize = 0f;
                if ((edge & EdgeType.Left) != 0)
                {
                    leftEdgeSize = length;
                }

                // A negative width means the trims are shorter than the drawn width and leave
                // something visible; otherwise the leaf is left unclipped and false is returned.
                float width = leftEdgeSize + rightEdgeSize - leaf.Dimension.RelativeWidth * leaf.Size;

                if (width < 0)
                {
                    RectangleF path = new RectangleF(
                        new PointF(
                            -leaf.Dimension.WidthLeftToCenter + (leftEdgeSize / leaf.Size),
                            -leaf.Dimension.HeightAboveCenter),
                        new SizeF(
                        	leaf.Dimension.RelativeWidth - ((rightEdgeSize + leftEdgeSize) / leaf.Size),
                            leaf.Dimension.RelativeHeight));
                    // Replaces any clipping the leaf already had, which is how ClipExtremity and
                    // ClipLastCenterPiece override earlier trims.
                    leaf.Clipping = new TreeItemClipping(TreeItemClippingType.Clipping, path);
                    return true;
                }
                return false;
            }

            private float CoveredLengthByExtremities
            {
                get
                {
                    return m_left.CoveredLength + m_right.CoveredLength;
                }
            }

            /// <summary>
            /// Places center copies side by side from xCenterOffset until they cover the span left
            /// between the extremities, and returns the total covered length. The total usually
            /// overshoots; for example, with 80 to fill and 30 per piece, the loop adds pieces at
            /// 30, 60 and 90.
            /// </summary>
            private float AddCenterPieces(float xCenterOffset, UpdateEventArgs e)
            {
                float coveredLengthByCenter = 0f;
                // Because the test uses <=, at least one piece is added whenever the remaining
                // span is non-negative; the loop ends only if centerCovered is positive.
                while (coveredLengthByCenter <= Length - CoveredLengthByExtremities)
                {
                    ImageLeaf leaf = new ImageLeaf(Target, Colorable, e.Cache[Composite.Center], Config.Flipping, SymmetricProjection.None);
                    // Scales the center image so that its height equals the strip thickness.
                    leaf.Size = (Config.Thickness / leaf.Dimension.RelativeHeight);
                    // Places the piece's right edge at xCenterOffset when filling leftwards, and
                    // its left edge there when filling rightwards.
                    if (Config.ClippingFromLeft)
                    {
                        leaf.Offset = new PointF(
                            xCenterOffset - (leaf.Size * leaf.Dimension.WidthRightToCenter),
                            0f);
                    }
                    else
                    {
                        leaf.Offset = new PointF(
                            xCenterOffset + (leaf.Size * leaf.Dimension.WidthLeftToCenter),
                            0f);
                    }
                    ClipEdges(leaf, EdgeType.Both);
                    // Each piece advances by its drawn width minus the two trimmed pixels, so the
                    // visible parts of consecutive pieces abut.
                    float centerCovered = (leaf.Size * leaf.Dimension.RelativeWidth) - (2 * m_pixelLength);
                    coveredLengthByCenter += centerCovered;

                    if (Config.ClippingFromLeft)
                    {
                        xCenterOffset -= centerCovered;
                    }
                    else
                    {
                        xCenterOffset += centerCovered;
                    }
                    m_leaf.Items.Add(leaf);
                }
                return coveredLengthByCenter;
            }

            /// <summary>
            /// Cuts the overshoot from the last center piece added, which is the last item in the
            /// list. For example, with 20 covered by extremities, 90 by center pieces and Length
            /// 100, clip is 10; at Size 15 that is 0.667 units, which leaves relWidth 1.333.
            /// </summary>
            private void ClipLastCenterPiece(float coveredLengthByCenter)
            {
                ImageLeaf leaf = (ImageLeaf)m_leaf.Items[m_leaf.Items.Count - 1];
                float clip = CoveredLengthByExtremities + coveredLengthByCenter - Length;

                float pixelClip = m_pixelLength / leaf.Size;
                float relWidth = leaf.Dimension.RelativeWidth - clip / leaf.Size;
                // An exact fit hides the piece instead of creating a zero-width clip.
                if (relWidth == 0f)
                {
                    leaf.Visible = false;
                    return;
                }
                float left;
                // When filling leftwards the last piece is the leftmost one, so the overshoot
                // comes off its left side; otherwise the left keeps its one-pixel trim and the
                // overshoot comes off the right.
                if (Config.ClippingFromLeft)
                {
                    left = -leaf.Dimension.WidthLeftToCenter + clip / leaf.Size;
                }
                else
                {
                    left = -leaf.Dimension.WidthLeftToCenter + pixelClip;
                }
                RectangleF path = new RectangleF(
                    new PointF(
                        left,
                        -leaf.Dimension.HeightAboveCenter),
                    new SizeF(
                        relWidth,
                        leaf.Dimension.RelativeHeight));
                leaf.Clipping = new TreeItemClipping(TreeItemClippingType.Clipping, path);
            }

            /// <summary>
            /// Shares the excess length of overlapping extremities among those included in the
            /// length, in proportion to their covered lengths. For example, with Length 50, left 40
            /// and right 20, the excess 10 is split as 6.67 and 3.33. An extremity that is not
            /// included gets 0, so ClipEdges leaves it untouched.
            /// </summary>
            private void ClipExtremity(ExtremityAdapter extremity, ExtremityAdapter oppositeExtremity)
            {
                float ExtremityEdgeLength = 0f;
                if (extremity.IncludeExtremityInLength)
                {
                    if (oppositeExtremity.IncludeExtremityInLength)
                    {
                        ExtremityEdgeLength = (CoveredLengthByExtremities - Length) *
                                              (extremity.CoveredLength /
                                               (oppositeExtremity.CoveredLength + extremity.CoveredLength));
                    }
                    else
                    {
                        ExtremityEdgeLength = CoveredLengthByExtremities - Length;
                    }
                }
                if (extremity.ExtremityLeaf != null)
                {
                    ClipEdges(extremity.ExtremityLeaf, ExtremityEdgeLength, extremity.Edge);
                }
            }

			/// <summary>
			/// Adds the extremities, then either stops on an exact fit, trims the extremities when
			/// they overflow, or fills the remaining gap with center pieces and cuts the last one.
			/// </summary>
			public void Update(UpdateEventArgs e)
			{
                // With zero length, only extremities drawn outside the range, those not included
                // in coverage, are added, and no center pieces are placed.
                if (Config.LeftPosition == Config.RightPosition)
                {
                    if ((Config.Coverage & FillerCoverage.IncludeLeft) == 0)
                    {
                        m_left.AddExtremityLeaf(e);
                    }
                    if ((Config.Coverage & FillerCoverage.IncludeRight) == 0)
                    {
                        m_right.AddExtremityLeaf(e);
                    }
                    return;
                }
                m_left.AddExtremityLeaf(e);
                m_right.AddExtremityLeaf(e);

				if (CoveredLengthByExtremities == Length)
				{
                    return;
				}
				
                // Both ClipExtremity calls are needed, because each one only trims the extremity
                // passed first.
                if (CoveredLengthByExtremities > Length)
                {
                    ClipExtremity(m_left, m_right);

                    ClipExtremity(m_right, m_left);
                    return;
                }

                float state;
                // Starts the center run at the inner edge of the extremity on the filling side,
                // moved back two pixel lengths; after ClipEdges trims one pixel, the visible start
                // is one pixel inside that edge.
                if (Config.ClippingFromLeft)
                {
                    state = Config.RightPosition - m_right.CoveredLength;
                    state += 2 * m_pixelLength;
                }
                else
                {
                    state = Config.LeftPosition + m_left.CoveredLength;
                    state -= 2 * m_pixelLength;
                }
                float coveredLengthByCenter = AddCenterPieces(state, e);

                if (coveredLengthByCenter > Length - CoveredLengthByExtremities)
                {
                    ClipLastCenterPiece(coveredLengthByCenter);
                    return;
                }
            }
			#endregion //Methods

            #region ExtremityAdapter Nested Class

            /// <summary>
            /// Places and measures one end piece; CoveredLength and ExtremityLeaf are valid only
            /// after AddExtremityLeaf has run for the current update.
            /// </summary>
            private class ExtremityAdapter
            {
            	private readonly ExtremityType m_extremity;
            	private readonly CompositeImageUpdater m_updater;
            	private ImageLeaf m_leaf;
            	private float m_coveredLength;

                public ExtremityAdapter(CompositeImageUpdater updater, ExtremityType extremity)
                {
                    m_extremity = extremity;
                    m_updater = updater;
                }

                public ExtremityType Extremity
                {
                    get
                    {
                        return m_extremity;
                    }
                }

                /// <summary>
                /// When the strip is flipped, the composite's left and right images trade places.
                /// </summary>
                private MetaDataCompositeExtremity ImageExtremity
                {
                    get
                    {
                        if (m_updater.Config.Flipping == Flipping.NoFlip)
                        {
                            return (m_extremity == ExtremityType.Left) ? m_updater.Composite.Left : m_updater.Composite.Right;
                        }
                        return (m_extremity == ExtremityType.Left) ? m_updater.Composite.Right : m_updater.Composite.Left;
                    }
                }

                public bool UseExtremity
                {
                    get
                    {
                        // An extremity is drawn only if the configuration enables it and its image
                        // is not empty.
                        return ((m_extremity == ExtremityType.Left) ? m_updater.Config.UseLeft : m_updater.Config.UseRight) && !ImageExtremity.IsEmpty;
                    }
                }

                public bool IncludeExtremityInLength
                {
                    get
                    {
                        return ((m_extremity == ExtremityType.Left) ? ((m_updater.Config.Coverage & FillerCoverage.IncludeLeft) != 0) : ((m_updater.Config.Coverage & FillerCoverage.IncludeRight) != 0));
                    }
                }

                private string DebugDescription
                {
                    get
                    {
                        return (m_extremity == ExtremityType.Left ? "LeftComposite" : "RightComposite");
                    }
                }

                /// <summary>
                /// The inner edge, the one facing the center pieces: the right edge for the left
                /// extremity, the left edge for the right one.
                /// </summary>
                public EdgeType Edge
                {
                    get
                    {
                        return m_extremity == ExtremityType.Left ? EdgeType.Right : EdgeType.Left;
                    }
                }

                public float Position
                {
                    get
                    {
                        return (m_extremity == ExtremityType.Left) ? m_updater.Config.LeftPosition : m_updater.Config.RightPosition;
                    }
                }

                public ImageLeaf ExtremityLeaf
                {
                    get
                    {
                        return m_leaf;
                    }
                }

                public float CoveredLength
                {
                    get
                    {
                        return m_coveredLength;
                    }
                }

                /// <summary>
                /// Creates the end-piece leaf, sizes it, and offsets it either inside the range,
                /// when included in coverage, or just outside it, and appends it to the owner's
                /// items.
                /// </summary>
                public void AddExtremityLeaf(UpdateEventArgs e)
                {
                    // Reset first so that a skipped extremity reports no leaf and zero covered
                    // length to the updater.
                    m_leaf = null;
                    m_coveredLength = 0f;

                    if (!UseExtremity)
                    {
                        return;
                    }

                    m_leaf = (ImageLeaf)e.Cache[ImageExtremity.Image].CreateLeaf(m_updater.Target, m_updater.Colorable, m_updater.Config.Flipping, ImageExtremity.Projection);

                    m_leaf.Size = m_updater.Config.Thickness / m_leaf.Dimension.RelativeHeight;
                    // Ratio scales the piece relative to the strip thickness, so an end piece can
                    // be taller or shorter than the center pieces.
                    m_leaf.Size *= ImageExtremity.Ratio;

                    float position = Position;

                    // Included pieces sit inside the range, with the outer edge one pixel beyond
                    // Position; covered length is the drawn width, less one pixel if the inner
                    // edge was trimmed.
                    if (IncludeExtremityInLength)
                    {
                        m_coveredLength = m_leaf.Size * m_leaf.Dimension.RelativeWidth;
                        if (m_updater.ClipEdges(m_leaf, Edge))
                        {
                            m_coveredLength -= m_updater.m_pixelLength;
                        }

                        if (Extremity == ExtremityType.Left)
                        {
                            position += m_leaf.Size * m_leaf.Dimension.WidthLeftToCenter;
                            position -= m_updater.m_pixelLength;
                        }
                        else
                        {
                            position -= m_leaf.Size * m_leaf.Dimension.WidthRightToCenter;
                            position += m_updater.m_pixelLength;
                        }
                    }
                    else
                    {
                        // Excluded pieces sit outside the range and cover nothing; the inner edge
                        // is drawn one pixel past Position and that pixel is trimmed away, so the
                        // visible edge lands on Position.
                        m_coveredLength = 0f;

                        m_updater.ClipEdges(m_leaf, Edge);

                        if (Extremity == ExtremityType.Left)
                        {
                            position -= m_leaf.Size * m_leaf.Dimension.WidthRightToCenter;
                            position += m_updater.m_pixelLength;
                        }
                        else
                        {
                            position += m_leaf.Size * m_leaf.Dimension.WidthLeftToCenter;
                            position -= m_updater.m_pixelLength;
                        }
                    }
                    m_leaf.Offset = new PointF(position, 0f);
                    m_updater.m_leaf.Items.Add(m_leaf);
                }
            }

            #endregion //ExtremityAdapter Nested Class

            #region Nested Classes

            private enum ExtremityType
            {
                Left,
                Right
            }

            #endregion //Nested Classes
		}

        #endregion //CompositeImageUpdater Nested Class

        #region Nested Classes


	    /// <summary>
	    /// Flags, so Both equals Right | Left and ClipEdges tests each bit on its own.
	    /// </summary>
	    [Flags]
        private enum EdgeType
        {
            Right = 1,
            Left = 2,
            Both = 3
        }

        #endregion Nested Classes
		#region Fields

        private ICompositeImageConfiguration m_config;
        private MetaDataComposite m_composite;
        private IHitTestTarget m_target;
        private IColorable m_colorable;
        private bool m_clipEdges;
	    /// <summary>
	    /// Grows with every Set…Visibility call, and the full list is replayed on each rebuild.
	    /// </summary>
	    private readonly ArrayList m_maskVisibilityOperations;
		
		#endregion Fields

    }
				

}
