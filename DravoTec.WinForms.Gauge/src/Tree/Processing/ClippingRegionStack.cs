using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;

using DravoTec.WinForms.Gauge.Tree.Processing;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
  #region ClippingRegionStack
  /// <summary>
  /// Represents the stack of clippings managed during the process.
  /// </summary>
  internal sealed class ClippingRegionStack : IDisposable
  {
    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="ClippingRegionStack"/> class.
    /// </summary>
    public ClippingRegionStack ()
    {
      m_clippings = new ArrayList ();
    } // ClippingRegionStack

    #endregion

    #region Implementation

    /// <summary>
    /// Releases all resources used by this clipping region stack.
    /// </summary>
    public void Dispose()
    {
      // Disposes only the stored paths; the list is not cleared.
      foreach (ClippingRegion clipping in m_clippings)
        clipping.Dispose ();       
    } // Dispose

    /// <summary>
    /// Retrieves the clipping region at the given index.
    /// </summary>
    private ClippingRegion this[int index]
    {
      get
      {
        return (ClippingRegion)m_clippings[index];
      } // get
    } // this

    /// <summary>
    /// Enables all the current clippings.
    /// </summary>
    public void EnableAllClippings()
    {
      foreach (ClippingRegion clipping in m_clippings)
        clipping.Enable = true;
    } // EnableAllClippings

    /// <summary>
    /// Disables all the current clippings.
    /// </summary>
    public void IgnoreCurrentClippings()
    {
      foreach (ClippingRegion clipping in m_clippings)
        clipping.Enable = false;
    } // IgnoreCurrentClippings

    /// <summary>
    /// Removes the clipping of the top.
    /// </summary>
    public void Pop()
    {
      // Removes the last entry without disposing it. Pop on an empty stack throws.
      m_clippings.Remove( this[m_clippings.Count-1] );        
    } // Pop

    /// <summary>
    /// Adds the clipping to the stack.
    /// </summary>
    /// <param name="context">Context of processing.</param>
    public void Push( IProcessingContext context )
    {
      // The item's path is cloned so the transform doesn't change the item's own clipping.
      // ClippingRegion clones it again, so this copy can be disposed at the end of the using
      // block.
      using (GraphicsPath path = (GraphicsPath)context.Item.Clipping.Path.Clone())
      {
        path.Transform ( context.Transform );
        m_clippings.Add( new ClippingRegion( path, context.Item.Clipping.Type ) );
      } //using
    } // Push

    /// <summary>
    /// Creates an updated clipping region from all the clippings in the stack, in device space:
    /// combined in the item's own small coordinates, libgdiplus rounds the region to whole units.
    /// </summary>
    /// <param name="context">Context of processing</param>
    public Region CreateClippingRegion( IProcessingContext context )
    {
      // Returns null when no clipping is enabled, meaning no clip at all, as opposed to an empty
      // region.
      Region res = null;

      foreach ( ClippingRegion clipping in m_clippings )
        if (clipping.Enable)
        { 
          using (GraphicsPath clippingPath = clipping.CreateClippingPath())
          {
            using (Region newClipping = new Region ())
            {
              // Reverse clipping is built with Xor on an infinite region instead of Exclude.
              if (clipping.Clipping == TreeItemClippingType.ReverseClipping)
              {
                // Xor against an infinite region keeps everything outside the path.
                newClipping.MakeInfinite();
                newClipping.Xor(clippingPath);
              }
              else
              {
                newClipping.MakeEmpty();
                newClipping.Union(clippingPath);
              }

              if (res == null)
              {
                res = new Region ();
                // The first enabled clipping starts from infinite, so the intersection is only as
                // small as the clippings make it.
                res.MakeInfinite ();
              }
              // Clippings combine by intersection, so each enabled entry can only shrink the
              // visible area.
              res.Intersect(newClipping);
            } //using
          } //using
      } //foreach

      return res;
    } // CreateClippingRegion
    #endregion

    #region Inner classes

    private sealed class ClippingRegion : IDisposable
    {
      #region Constructor

      public ClippingRegion ( GraphicsPath path, TreeItemClippingType clipping )
      {
        m_clipping = clipping;
        m_path = (GraphicsPath) path.Clone ();
        m_enable = true;
      } // ClippingRegion

      #endregion

      #region Implmentation

      /// <summary>
      /// Releases all resources used by this clipping region.
      /// </summary>
      public void Dispose ()
      {
        m_path.Dispose ();
      } // Dispose

      /// <summary>
      /// Stored paths are in the device space of the push. The caller must dispose the returned path.
      /// </summary>
      public GraphicsPath CreateClippingPath()
      { 
        GraphicsPath clippingPath = (GraphicsPath) m_path.Clone();
        return clippingPath;
      } // CreateClippingPath

      #region Helpers

      public TreeItemClippingType Clipping
      {
        get { return m_clipping; }
      } // Clipping

      public bool Enable 
      {
        get { return m_enable; }
        set { m_enable = value; }
      } // Enable 

      #endregion

      #endregion

      #region Fields

      private readonly GraphicsPath m_path;
      private readonly TreeItemClippingType m_clipping;

      private bool m_enable;

      #endregion
    } // Class ClippingRegion

    #endregion

    #region Fields

    private readonly ArrayList m_clippings;

    #endregion
  } // Class ClippingRegionStack
  #endregion
} // Namespace DravoTec.WinForms.Gauge.Tree.Processing
