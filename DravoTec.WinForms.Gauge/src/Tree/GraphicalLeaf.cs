using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using DravoTec.WinForms.Gauge.HitDetection;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
  #region GraphicalLeaf
  /// <summary>
  /// Represents the terminal element in the tree item hierarchy of graphicals.
  /// </summary>
  internal abstract class GraphicalLeaf : GraphicalTreeItem, IHitTestTargetBoundable
  {
    #region Constructor 

    /// <summary>
    /// Initializes a new instance of the <see cref="GraphicalLeaf"/> class.
    /// </summary>
    protected GraphicalLeaf() : this( NullHitTestTarget.NullTarget )
    {
    } // GraphicalLeaf()

    /// <summary>
    /// Initializes a new instance of the <see cref="GraphicalLeaf"/> class.
    /// </summary>
    /// <param name="target">The target of the graphical leaf.</param>
    protected GraphicalLeaf( IHitTestTarget target )
    {
      // A null target is allowed: the hash code and Draw both check for it.
      m_target = target;      
      m_antialiasing = TreeLeafAntialiasingType.UseCurrentAntialiasingOption;
    } // GraphicalLeaf( IHitTestTarget target )
 
    #endregion

    #region Object redefinitions

    /// <summary>
    /// Returns hashcode of the leaf.
    /// </summary>
    public override int GetHashCode ()
    {
      if (m_target != null)
        return m_target.GetHashCode () + base.GetHashCode ();

      return base.GetHashCode ();
    } // GetHashCode

    /// <summary>
    /// Retrieves a string representation of the leaf.
    /// </summary>
    public override string ToString ()
    {
      return string.Format ( "{0} (Target: {1})", GetType ().Name, m_target );
    } // string
    #endregion

    #region Implementation

    /// <summary>
    /// Returns or sets the leaf's antialiasing type.
    /// </summary>
    public TreeLeafAntialiasingType Antialiasing
    {
      get
      {
        return m_antialiasing;
      } // get

      set
      {
        m_antialiasing = value;
      } // set
    } // Antialiasing    
       
    /// <summary>
    /// Gets the target associated with this leaf.
    /// </summary>
    public IHitTestTarget Target
    {
      get
      {
        return m_target;
      } // get
    } // Target

    /// <summary>
    /// Retrieves whether this leaf has a thickness or not.
    /// </summary>
    public virtual bool HasThickness
    {
      get
      {
        return true;
      }
    } // HasThickness

    /// <summary>
    /// Retrieves the paths of this leaf used to test whether a tested point belongs the target.
    /// </summary>
    public virtual GraphicsPath[] HitTestPaths
    {
      get
      {
        return new GraphicsPath[0];
      } // get
    } // HitTestPath

    /// <summary>
    /// Retrieves the paths of this leaf used to test whether a tested point belongs the target. 
    /// If this is implemented, it will override the hit test paths (no effect on visual graphics).
    /// </summary>
    public virtual SubHitTest[] SubHitTestPaths
    {
      get
      {
        return new SubHitTest[0];
      } // get
    } // SubHitTestPaths

    /// <summary>
    /// Retrieves the path that should be used for testing the point within the shadow of this leaf, or
    /// null if there is no shadow.
    /// </summary>
    public virtual GraphicsPath ShadowPath
    {
      get
      {
        return null;
      }
    } // ShadowPath

    /// <summary>
    /// Retrieves the path that should be used for testing the point within the shadow of this leaf, or
    /// null if there is no shadow.
    /// </summary>
    public GraphicsPath HitTestShadowPath
    {
      get
      {
        if (m_shadow == null)
          return null;

        // A new path is built on each read, so the caller disposes it.
        return m_shadow.CreateShadowHitTestPath( this );
      } // get
    } // HitTestShadowPath

    /// <summary>
    /// Sets the shadow to this leaf.
    /// </summary>
    /// <param name="shadow">The shadow propeerty of this leaf.</param>
    public void SetShadow( ShadowRenderer shadow )
    {
      m_shadow = shadow;
    } // SetShadow

    /// <summary>
    /// Renders the leaf into the context which was passed as a parameter.
    /// </summary>
    /// <param name="g">Graphics context used for rendering the leaf.</param>
    public void Draw ( IGraphicsEx g )
    {
      // The shadow is drawn first so the leaf paints over it, and before the smoothing change so
      // it uses the caller's smoothing.
      if (m_shadow != null)
        m_shadow.RenderShadow ( this, g );

      SmoothFlags save = g.Smooth;

      if (Antialiasing == TreeLeafAntialiasingType.Antialiasing)
        g.Smooth = SmoothFlags.Antialiasing | SmoothFlags.AntialiasingHighQuality | SmoothFlags.InterpolationHighQuality;
      else if (Antialiasing == TreeLeafAntialiasingType.NoAntialiasing)
        g.Smooth = SmoothFlags.None;

      // A hot spot is registered only for a non-empty tooltip, so leaves without tips don't
      // produce empty hot spots.
      if (Target != null && Target.DisplayedToolTip != string.Empty)
        g.CurrentObject = new HotSpot( Target.DisplayedToolTip );

      PostDraw ( g );

      // The hot spot and smoothing are put back after PostDraw so the next leaf starts from the
      // caller's state. An exception in PostDraw skips this.
      g.CurrentObject = null;
      g.Smooth = save;
    } // Draw

    /// <summary>
    /// Performs post-drawing operations specific to the derivation. The current transform is correct and is
    /// expected not to change.
    /// </summary>
    /// <param name="g">Graphics context used for post-drawing operations.</param>
    protected abstract void PostDraw( IGraphicsEx g );

    #endregion

    #region Fields

    private TreeLeafAntialiasingType m_antialiasing;
    private ShadowRenderer m_shadow;
    private IHitTestTarget m_target;

    #endregion
  } // Class GraphicalLeaf
  #endregion
} // Namespace DravoTec.WinForms.Gauge.Tree
