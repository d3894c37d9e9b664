using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Tree
{
  #region GraphicalTreeItem

  /// <summary>
  /// Represents a graphical representation of a tree item.
  /// </summary>
  internal abstract class GraphicalTreeItem : IGraphicalTreeItem, IViewable, IDisposable
  {
    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="GraphicalTreeItem"/> class.
    /// </summary>
    protected GraphicalTreeItem()
    {
      // Size 1 and no offset or location give an identity transform; see IsIdentityTransform.
      m_size = 1;
      m_pass = ProcessingPass.AlwaysProcessed;
      m_visible = true;
      m_transformDirtyFlag = false;      
    } // GraphicalTreeItem()
 
    #endregion

    #region Object redefinitions

    /// <summary>
    /// Retrieves the hash code of this tree item.
    /// </summary>
    public override Int32 GetHashCode()
    {
      // Built only from placement values, so two items with the same placement share a hash code.
      return m_offset.GetHashCode () + m_radialLocation.GetHashCode () + m_size.GetHashCode ();
    } // GetHashCode
    
    #endregion

    #region Private Methods

    private void DisposeClipping()
    {
      if (m_clipping != null)
      {
        m_clipping.Dispose();
        m_clipping = null;
      }
    } // DisposeClipping()

    /// <summary>
    /// Release all resources used by this graphical tree item.
    /// </summary>
    public virtual void Dispose()
    {      
      DisposeClipping();
    } // Dispose()

    #endregion

    #region Public

    /// <summary>
    /// Returns or sets whether the underlying tree item will be rendered or not.
    /// </summary>
    public bool Visible
    {
      get
      {
        return m_visible;
      } // get

      set
      {
        m_visible = value;
      } // set
    } // Visible

    /// <summary>
    /// Returns or sets the parent node of the graphical tree item.
    /// </summary>
    /// <remarks>
    /// Always use this property to set the parent of the graphical tree item 
    /// because it performs additional operation such as the disposal of the clipping.
    /// </remarks>
    public GraphicalNode Parent
    {
      get
      {
        return m_parent;
      } // get

      set
      {
        // Detaching from a parent disposes the clipping, so an item moved to another node loses
        // it.
        m_parent = value;
        if (value == null)
          DisposeClipping();
      } // set
    } // Parent

    /// <summary>
    /// Calls vanish from non-DEBUG builds, arguments included.
    /// </summary>
    [Conditional( "DEBUG" )]
    public static void SetDebugDescription( GraphicalTreeItem treeItem, string description )
    {
    } // SetDebugDescription

    /// <summary>
    /// Returns or sets the underlying element that caused the creation of that node in the tree.
    /// </summary>
    public object UnderlyingElement
    {
      get
      {
        return m_underlyingElement;
      } // get

      set
      {
        m_underlyingElement = value;
      } // set
    } // UnderlyingElement

    /// <summary>
    /// Called back when the initial tree item is requesting a regeneration.
    /// </summary>
    /// <param name="e">Arguments used to regenerate the tree.</param>
    public virtual void OnUpdate ( UpdateEventArgs e )
    {
      if (Update != null)
        Update ( this, e );
    } // OnUpdate

    /// <summary>
    /// Returns or sets whether clipping should apply or not to this graphical tree item.
    /// </summary>
    public bool IgnoreClipping
    {
      get
      {
        return m_ignoreClipping;
      } // get

      set
      {
        m_ignoreClipping = value;
      } // set
    } // IgnoreClipping

    public TreeItemClipping Clipping
    {
      get
      {
        return m_clipping;
      } // get

      set
      {        
        // The old clipping is disposed even if the same instance is assigned again.
        DisposeClipping ();
        m_clipping = value;
      } // set
    } // Clipping

    /// <summary>
    /// Returns or sets the items transformation radial point.
    /// </summary>
    /// <remarks>The point is relative to 0,0 and the size is expected to be 1. To give more space
    /// in the node's coordinate, see how <see cref="Offset"/> must be used. </remarks>    
    public RadialPoint RadialLocation
    {
      get
      {
        return m_radialLocation;
      } // get

      set
      {
        m_radialLocation = value;
        m_transformDirtyFlag = true;
      } // set
    } // RadialLocation

    /// <summary>
    /// Returns or sets the offset that must be taken into account before translating the item to its location.
    /// </summary>
    public PointF Offset
    {
      get
      {
        return m_offset;
      } // get

      set
      {
        m_offset = value;
        m_transformDirtyFlag = true;
      } // set
    } // Offset

    /// <summary>
    /// Returns or sets the items transformation scaling.
    /// </summary>
    public float Size
    {
      get
      {
        return m_size;
      } // get

      set
      {
        m_size = value;
        m_transformDirtyFlag = true;
      } // set
    } // Size

    /// <summary>
    /// Returns or sets whether the underlying tree item is using size consideration in the original item's coordinate system,
    /// or in relative ones. For instance, in original coordinates, a text could appear very small when it is below an angle of
    /// 45 degrees.
    /// 
    /// If this is set to true, that will keep the pivot used for rotation and centering but ensure a size of 1 is 
    /// untransformed.
    /// </summary>
    /// <remarks>This property is expected to grow in abilities. Remember that it doesn't support extensively all transformations.
    /// For instance, it doesn't support shearing.</remarks>
    public bool UseAbsoluteSizing
    {
      get
      {
        return m_useAbsoluteSizing;
      } // get

      set
      {
        m_useAbsoluteSizing = value;
        m_transformDirtyFlag = true;
      } // set
    } // UseAbsoluteSizing

    public void ComputeTransform( Matrix mx )
    {
      ComputeTransform( mx, MatrixOrder.Prepend );
    } // ComputeTransform

    public bool IsIdentityTransform
    {
      // Compares floats exactly, so a tiny leftover angle or offset counts as a real transform.
      get { return Offset.X == 0.0f && Offset.Y == 0.0f && RadialLocation.Angle == 0.0f && RadialLocation.Radius == 0.0f && Size == 1.0f; }
    } // IsIdenityTransform

    public bool IsTransformDirty
    {
      get { return m_transformDirtyFlag; }
    } // IsTransformDirty

    public void ResetTransformDirtyFlag()
    {
      m_transformDirtyFlag = false;
    } // ResetTransformDirtyFlag()

    public void ComputeTransform( Matrix mx, MatrixOrder order )
    {
      // Translation by [0, 0] isn't done because it doesn't do anything and the matrix system seems to have a bug
      // in that case and isn't taking into consideration its former translation (that happens when the node isn't
      // an immediate child of the node containing its location/scaling, which has the translation != [0, 0]

      PointF offset = Offset;
      // Steps are skipped when they would do nothing, so an identity transform leaves the matrix
      // untouched. The order is offset, rotate, radial move along the rotated X axis, then scale.
      if (offset.X != 0.0f || offset.Y != 0.0f)
        mx.Translate(offset.X, offset.Y, order);

      RadialPoint location = RadialLocation;

      // Rotation by angle == 0.0f is the same with the same caveat as the one above for Translation
      if (location.Angle != 0.0f)
        mx.Rotate( location.Angle, order );

      // Translation by [0, 0] is the same with the same caveat as the one above for Translation
      if (location.Radius != 0.0)
        mx.Translate( location.Radius, 0.0f, order );
   
      if (Size != 1.0f)
        mx.Scale( Size, Size, order );

      // The length of the first matrix column is the current X scale. For example, elements 3 and
      // 4 give a scale of 5, and multiplying by 1/5 brings a unit length back to 1 while keeping
      // the rotation. A zero scale divides by zero.
      if (UseAbsoluteSizing)
      {
        float offsetX = mx.OffsetX;
        float offsetY = mx.OffsetY;
        float elem0 = mx.Elements[0];
        float elem1 = mx.Elements[1];
        float scale  = elem0 * elem0 + elem1 * elem1;
        scale = (float) Math.Sqrt( scale );

        mx.Scale( 1.0f / scale, 1.0f / scale, order );
      }       
    } // ComputeTransform

    #endregion

    #region Fields

    private RadialPoint m_radialLocation;
    private PointF m_offset;
    private float m_size;

    private GraphicalNode m_parent;
    private object m_underlyingElement;

    private TreeItemClipping m_clipping;
    private ProcessingPass m_pass;
    private bool m_visible;
    private bool m_transformDirtyFlag;
    private bool m_ignoreClipping;
    private bool m_useAbsoluteSizing;

    #endregion

    #region Events

    /// <summary>
    /// Raised when the graphical item needs to be updated (maybe re-calculated).
    /// </summary>
    public event UpdateEventHandler Update;
    
    #endregion
  } // Class GraphicalTreeItem
  #endregion
} // Namespace DravoTec.WinForms.Gauge.Tree
