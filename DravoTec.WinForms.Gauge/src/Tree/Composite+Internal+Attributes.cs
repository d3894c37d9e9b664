using System;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge.Tree {
    /// <summary>
    /// Signature for notifications that part of the graphical tree must be redrawn.
    /// GraphicalTreeInvalidateArgs carries what was invalidated.
    /// </summary>
    internal delegate void GraphicalTreeInvalidateHandler(object sender, GraphicalTreeInvalidateArgs e);

	/// <summary>
	/// Identifies a composite image which is used to write the gauge section
	/// composite image.
	/// </summary>
    internal interface ICompositeImageConfiguration {
		/// <summary>
		/// Gets the thickness of the composite image
		/// </summary>
        float Thickness { get;}

		/// <summary>
		/// Gets the left position of the composite image
		/// </summary>
        float LeftPosition { get;}

		/// <summary>
		/// Gets the right position of the composite image
		/// </summary>
        float RightPosition { get; }

		/// <summary>
		/// Queries if the composite image uses the left position
		/// </summary>
        bool UseLeft { get;}

		/// <summary>
		/// Queries if the composite image uses the right position
		/// </summary>
        bool UseRight { get;}

		/// <summary>
		/// Gets the filler coverage parameter used to center the
		/// composite image on the boundaries
		/// </summary>
        FillerCoverage Coverage { get;}

		/// <summary>
		/// Gets flipping parameter of the composite image
		/// </summary>
        Flipping Flipping { get;}

		/// <summary>
		/// Queries if the current composite image uses clipping from
		/// left
		/// </summary>
        bool ClippingFromLeft { get;}
    }

	/// <summary>
	/// Describes the vertical position of a composite image relative to the
	/// other elements of the gauge
	/// </summary>
    public enum CompositeVerticalPosition {
		/// <summary>
		/// The vertical position does not apply
		/// </summary>
        NotApplicable = 0,

		/// <summary>
		/// Behind the indicators
		/// </summary>
        BehindIndicators = 1,

		/// <summary>
		/// Above the indicators
		/// </summary>
        AboveIndicators = 2,

		/// <summary>
		/// Outside the border
		/// </summary>
        OutsideBorder = 3,

		/// <summary>
		/// Above the needles
		/// </summary>
        AboveNeedles = 4,

		/// <summary>
		/// Behind the needles
		/// </summary>
        BehindNeedles = 5,

		/// <summary>
		/// Above the tickmarks
		/// </summary>
        AboveTickmarks = 6,

		/// <summary>
		/// Behind the tickmarks
		/// </summary>
        BehindTickmarks = 7,
    }

	/// <summary>
	/// Describes the type of layer when rendering the gauge
	/// but do not exactly sorted in terms of drawing order. This enumeration
	/// is used to discriminate many types of gauge layers capable of writing 
	/// different things in the gauge like scale related elements, image or cap
	/// related ones
	/// </summary>
    public enum GaugeLayerType {
		/// <summary>
		/// Undefined gauge layer
		/// </summary>
        None = 0x0,

		/// <summary>
		/// Gauge background layer that only support background
		/// </summary>
		Background = 0x01,

		/// <summary>
		/// This gauge layer is used to support scale title, scale tickmarks
		/// scale firm labels or gauge title. It does not support cap.
		/// </summary>
        ScaleTickmarkTitle = 0x02,

		/// <summary>
		/// Gauge layer that is dedicated to tickmarks
		/// </summary>
        Tickmarks = 0x04,

		/// <summary>
		/// The gauge image layer embeds only the gauge image.
		/// </summary>
        Image = 0x08,

		/// <summary>
		/// The gauge inner element layer has been designed to display only an
		/// inner gauge.
		/// </summary>
        InnerGauge	= 0x10,

		/// <summary>
		/// The indicator layer supports all ordinary indicators and range markers
		/// except for the gauge central cap
		/// </summary>
        Indicator = 0x20,

		/// <summary>
		/// The cap layer only accepts central cap
		/// </summary>
        Cap = 0x40,

		/// <summary>
		/// The glare layer is the uppermost layer for drawing.
		/// </summary>
        Glare = 0x80,

		/// <summary>
		/// All gauge layers are set
		/// </summary>
        All = 0x7FFFFFFF
    }

	/// <summary>
	/// Describes the type of clipping to use when a layer is used during the
	/// rendering process
	/// </summary>
    public enum LayerCacheType {
		/// <summary>
		/// No layer cache is used
		/// </summary>
        None,

		/// <summary>
		/// Uncompressed cache layer mode is used
		/// </summary>
        Uncompressed,

		/// <summary>
		/// Compressed cache layer mode is used
		/// </summary>
        Compressed
    }

	/// <summary>
	/// Identifies a layerable indexed element
	/// </summary>
    internal interface ILayerableIndexedElement : ILayerableElement {
        /// <summary>
        /// Position of this element among the rendering layers. Keep it consistent with the layer
        /// that actually holds the element. Layer kinds are the GaugeLayerType bits, each a single
        /// bit, so several kinds combine with |. Their values are not the drawing order. All is
        /// 0x7FFFFFFF: every bit except the sign bit is set, so masking any layer kind with All is
        /// non-zero. The drawing order itself follows ProcessingPass, whose numeric values rise
        /// from AlwaysProcessed (0) to OutsideFrame (8). Keep those numbers ascending when adding a
        /// pass, because the comments describe each pass as lying above the one before. In
        /// TreeItemClippingType, UseClippingAreaToInvalidateTreeOnly is 0x03, which equals Clipping
        /// | ReverseClipping. That enum is not marked Flags, so compare its values with equality; a
        /// bit test would mistake the third value for both others.
        /// </summary>
        int LayerIndex { get; set;}
    }

	/// <summary>
	/// An element that can be rendered by small individual graphical layer
	/// </summary>
    public interface ILayerableElement {
        /// <summary>
        /// None, Uncompressed or Compressed caching of this element's layer. Choosing None makes
        /// the element redraw without a cached layer.
        /// </summary>
        LayerCacheType LayerCacheType { get; set;}
    }

	/// <summary>
	/// Identifies a graphical node (and takes its parent layer)
	/// </summary>
    internal interface ILayerableGraphicalNode {
        /// <summary>
        /// Layer node that owns this graphical node. Reassign it whenever the node moves to another
        /// layer, so that invalidation reaches the right layer.
        /// </summary>
        GraphicalLayerNode ParentLayer { get; set;}
    }

	/// <summary>
	/// Identifies an item of the composite graphical tree
	/// </summary>
    internal interface IGraphicalTreeItem {
		/// <summary>
		/// Gets the size of this item which is used when sizing the group node (and sets the group size
		/// based on its content)
		/// </summary>
        float Size { get; set;}

		/// <summary>
		/// Gets the location by taking the rotation in account
		/// </summary>
        RadialPoint RadialLocation { get; set;}

		/// <summary>
		/// Gets or sets the offset applied to this item
		/// </summary>
        System.Drawing.PointF Offset { get; set;}
    }

	/// <summary>
	/// Describes a collection of invalidatable regions
	/// </summary>
    internal interface IInvalidatedPairedRegionCollection : IDisposable {
		/// <summary>
		/// Indicates whether we need to invalidate all
		/// </summary>
        bool NeedToInvalidateAll { get;}

		/// <summary>
		/// Computes the invalidated rectangle
		/// </summary>
        System.Drawing.Rectangle ComputeInvalidatedRectangle();

		/// <summary>
		/// Draws the invalidated regions
		/// </summary>
        void DrawInvalidatedRegions(SysaVo.WinForms.Internal.IGraphicsEx g);

		/// <summary>
		/// Updates the regions inside the list and changes their type
		/// based on the information contained in the invalidated node
		/// </summary>
		void UpdateRegion(GraphicalNode invalidatedNode, System.Drawing.Drawing2D.GraphicsPath path, System.Drawing.Drawing2D.Matrix transform);            

		/// <summary>
		/// Backups current regions to convert them back if necessary
		/// </summary>
        void SaveCurrentRegions(GraphicalNode invalidatedNode);
    }


	/// <summary>
	/// Describes the order you want things to be processed.
	/// </summary>
	[AutoEnumConvertAttribute]
    internal enum ProcessingPass {
		/// <summary>
		/// The action is always processed before default
		/// </summary>
		AlwaysProcessed = 0,

		/// <summary>
		/// Default gauge leaf pass
		/// </summary>
		Default = 1,

		/// <summary>
		/// Above scale pass
		/// </summary>
		AboveScale = 2,

		/// <summary>
		/// Tickmark pass
		/// </summary>
		Tickmarks = 3,
		
		/// <summary>
		/// Above tickmarks pass not including indicator pass (above indicators and tickmarks, not including indicators)
		/// </summary>
		AboveTickmarks = 4,

		/// <summary>
		/// Above tickmarks pass including indicator pass (above indicators and tickmarks, including indicators)
		/// </summary>
		AboveIndicatorsAndTickmarks = 5,

		/// <summary>
		/// Above indicators and tickmarks and indicators, including the cap pass
		/// </summary>
		AboveIndicatorsAndTickmarksAndCap = 6,

		/// <summary>
		/// Above all pass
		/// </summary>
		Glare = 7,

		/// <summary>
		/// Frame pass (upmost pass)
		/// </summary>
		OutsideFrame = 8,
    }

	/// <summary>
	/// Identifies a given size dimension
	/// </summary>
	[Flags]
	internal enum SizeDimensionType {
		/// <summary>
		/// Undefined size dimension (hence no size dimension)
		/// </summary>
		None = 0x0,
		/// <summary>
		/// The width only should be taken in account
		/// </summary>
		Width = 0x1,
		/// <summary>
		/// The height only should be taken in account
		/// </summary>
		Height = 0x2,
		/// <summary>
		/// Both width and height should be taken in account (this is mostly
		/// the behavior of a square or a rectangle)
		/// </summary>
		Both = 0x3
	}

	/// <summary>
	/// Describes the relationship between an element and the clipping
	/// settings that applies for a section
	/// </summary>
	internal enum TreeItemClippingType {
		/// <summary>
		/// If the element contains an image, the tick marks are clipped to
		/// the bounds of the image, similar to the composite image effect.
		/// </summary>
		Clipping = 0x01,

		/// <summary>
		/// If the element contains an image, the tick marks are clipped to
		/// an area different to the image, whose bounds are defined by the properties
		/// of the section.
		/// </summary>
		ReverseClipping = 0x02,

		/// <summary>
		/// The clipping area is only used to invalidate the tree.
		/// </summary>
		UseClippingAreaToInvalidateTreeOnly = 0x03,
	}
}
