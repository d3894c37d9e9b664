using System.Drawing;
using System.Drawing.Drawing2D;

using DravoTec.WinForms.Gauge.HitDetection;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
  #region BitmapLeaf
  /// <summary>
  /// Represents the leaf of a graphical bitmap.
  /// </summary>
  internal sealed class BitmapLeaf : GraphicalLeaf
  {
    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="BitmapLeaf"/> class.
    /// </summary>
    /// <param name="target">The target of this bitmap leaf.</param>
    /// <param name="image">The image of this bitmap leaf.</param>
    /// <param name="ratioBetweenHeightAndWidth">The ration between height and width of this bitmap leaf.</param>
    public BitmapLeaf ( IHitTestTarget target, Image image, float ratioBetweenHeightAndWidth )
      : base ( target )
    {
      // The image is only referenced, not copied; Dispose leaves it alone, so its owner must keep
      // it alive while this leaf draws.
      m_image = image;
      m_localTransform = ShareUtils.CreateInvertedMatrix ();
      // The box is one unit wide and ratioBetweenHeightAndWidth units high, so the leaf's Size
      // scales the bitmap's width.
      m_boundingBox = new RectangleF ( PointF.Empty, new SizeF ( 1.0f, ratioBetweenHeightAndWidth ) );
      m_hitZone = new GraphicsPath ();
      m_hitZone.AddRectangle ( m_boundingBox );
      // The hit zone is baked in the same local transform that PostDraw prepends, so hit tests
      // line up with the drawn image.
      m_hitZone.Transform ( m_localTransform );
    } // BitmapLeaf

    #endregion

    #region Implementation

    /// <summary>
    /// Releases all resources used by this bitmap leaf.
    /// </summary>
    public override void Dispose ()
    {
      base.Dispose ();
      m_hitZone.Dispose ();
      m_localTransform.Dispose ();
    } // Dispose

    /// <summary>
    /// Retrieves the paths used to test whether a tested point belongs the target.
    /// </summary>
    public override GraphicsPath[] HitTestPaths
    {
      get
      {
        return new GraphicsPath[] { m_hitZone };
      } // get
    } // HitTestPaths

    /// <summary>
    /// Performs post-drawing operations specific to the derivation. The current transform is correct and is
    /// expected not to change.
    /// </summary>
    /// <param name="g">Graphics context used for post-drawing operations.</param>
    protected override void PostDraw ( IGraphicsEx g )
    {
      object save = g.Save ();
      // Prepending applies the local transform in leaf space before the tree's transform; the Save
      // and Restore pair undoes it after drawing.
      g.MultiplyTransform ( m_localTransform, MatrixOrder.Prepend );
      g.DrawImage ( m_image, m_boundingBox );
      g.Restore ( save );
    } // PostDraw

    #endregion

    #region Fields

    private RectangleF m_boundingBox = RectangleF.Empty;
    private Image m_image;
    private GraphicsPath m_hitZone;
    private Matrix m_localTransform;

    #endregion
  } // Class BitmapLeaf
  #endregion
} // Namespace DravoTec.WinForms.Gauge.Tree
