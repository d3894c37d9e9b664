/*
 * Debug drawing helpers for the gauge renderer: static methods draw rectangles, paths, hit zones,
 * crosses, coordinate axes, invalidated regions and angular pies on an IGraphicsEx, or attach
 * leaves to tree nodes. Each public static method that does work carries
 * Conditional("DRAWINGTRACE"), so calls to it are dropped unless the calling code is built with
 * that symbol defined. Inside a call, GetTrace picks an EnabledDrawingTrace when the static
 * s_enable flag is on (and a graphics object was given), otherwise a DisabledDrawingTrace whose
 * methods do nothing, and the arguments are forwarded to it unchanged. The flag is set by Enable
 * and Reset and is gated by AssemblySettings.Current.DrawingTrace.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.VectorialEngine;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge 
{
  #region  DrawingTrace

  #region IDrawingTrace

  /// <summary>
  /// Operations a trace object performs; the enabled implementation draws on its stored graphics
  /// and the disabled one ignores every call, so the static facade needs no flag checks of its own.
  /// </summary>
  interface IDrawingTrace
  {
    void DrawCoordinateSystem(PointF center);
    void DrawCross(PointF center, float crossSize, Color color);
    void Draw(Color color, float thickness, RectangleF rect);
    void Draw(Color color, float thickness, SubHitTest[] zones);
    void Draw(Color color, float thickness, GraphicsPath[] paths);
    void Draw(Color color, float thickness, RectangleF rect, DrawingTraceTransformType transformType);
    void Fill(Color color, GraphicsPath path);
    void Fill(Color color, GraphicsPath[] paths);
    void Fill(Color color, RectangleF rect);
    void Fill(Color color, RectangleF rect, DrawingTraceTransformType transformType);
    void Add(GraphicalNode node, GraphicalLeaf leaf, RadialPoint point);
    void Draw(IInvalidatedPairedRegionCollection invalidatedRegions);
    void Draw(AppliedAnglesCalculator.GeometricalPie pie, Color color);
  }

  #endregion

  #region DrawingTrace

  internal class DrawingTrace
  {
    #region ctor

    /// <summary>
    /// Runs once, before the type is first used, and subscribes to changes of the current assembly
    /// settings.
    /// </summary>
    static DrawingTrace()
    {
      AssemblySettings.Current.Changed += assemblySettings_Changed;
    }

    #endregion

    #region event handlers

    static void assemblySettings_Changed(object sender, EventArgs e)
    {
    }

    #endregion
    #region Definitions

    /// <summary>
    /// Graphics stored by SetDefaultGraphics and cleared by Reset; it is only exposed through
    /// DefaultGraphics and is not used by GetTrace.
    /// </summary>
    static IGraphicsEx s_defaultGraphics;
    /// <summary>
    /// False until Enable or Reset turns it on, so by default every call goes to the do-nothing
    /// trace.
    /// </summary>
    static bool s_enable;

    #region DisabledDrawingTrace

    /// <summary>
    /// Null-object trace: every member is empty, so a call through it costs only the allocation
    /// made in GetTrace.
    /// </summary>
    private class DisabledDrawingTrace : IDrawingTrace
    {
      public void DrawCoordinateSystem(PointF center)
      {
      }

      public void DrawCross(PointF center, float crossSize, Color color)
      {
      }

      public void Draw(Color color, float thickness, RectangleF rect)
      {
      }

      public void Draw(Color color, float thickness, GraphicsPath[] paths)
      {
      }

      public void Draw(Color color, float thickness, SubHitTest[] zones)
      {
      }

      public void Draw(Color color, float thickness, RectangleF rect, DrawingTraceTransformType transformType)
      {
      }

      public void Fill(Color color, GraphicsPath path)
      {
      }

      public void Fill(Color color, GraphicsPath[] paths)
      {
      }

      public void Fill(Color color, RectangleF rect)
      {
      }

      public void Fill(Color color, RectangleF rect, DrawingTraceTransformType transformType)
      {
      }

      public void Add(Tree.GraphicalNode node, Tree.GraphicalLeaf leaf, RadialPoint point)
      {
      }

      public void Draw(IInvalidatedPairedRegionCollection invalidatedRegions)
      {
      }

      public void Draw(AppliedAnglesCalculator.GeometricalPie pie, Color color)
      {
      }
    }

    #endregion

    #region EnabledDrawingTrace

    private class EnabledDrawingTrace : IDrawingTrace
    {
      /// <summary>
      /// g is null only when the trace comes from the parameterless GetTrace, which is used just
      /// for Add, the one member that does not draw.
      /// </summary>
      public EnabledDrawingTrace(IGraphicsEx g)
      {
        m_g = g;
      }

      void IDrawingTrace.DrawCoordinateSystem(PointF center)
      {
        EngineUtils.DrawCoordinateSystem(m_g, center);
      }

      void IDrawingTrace.DrawCross(PointF center, float crossSize, Color color)
      {
        EngineUtils.DrawCross(m_g, center, crossSize, color);
      }

      void IDrawingTrace.Draw(Color color, float thickness, RectangleF rect)
      {
        // A fresh pen per call is disposed by the using block; only a pen is passed, with a null
        // brush, the reverse of the rectangle Fill overload.
        using (Pen pen = new Pen(color, thickness))
          m_g.PaintRectangle(null, pen, rect.X, rect.Y, rect.Width, rect.Height);
      }

      void IDrawingTrace.Draw(Color color, float thickness, RectangleF rect, DrawingTraceTransformType transformType)
      {
        // The saved state is restored after drawing, so a UseIdentity transform only applies to this one
        // rectangle and the caller's transform is kept.
        var old = m_g.Save();
        if (transformType == DrawingTraceTransformType.UseIdentity)
        {
          var m = new Matrix();
          m.Reset();
          m_g.Transform = m;
        }

        ((IDrawingTrace)this).Draw(color, thickness, rect);

        m_g.Restore(old);
      }

      private void Draw(Pen pen, GraphicsPath path)
      {
        m_g.PaintPath(null, pen, path);
      }

      /// <summary>
      /// Collects each zone's Path and hands them to the path overload so all zones share one pen;
      /// an empty array draws nothing and a null array throws on Length.
      /// </summary>
      void IDrawingTrace.Draw(Color color, float thickness, SubHitTest[] zones)
      {
        var paths = new GraphicsPath[zones.Length];
        for(var i =0; i < zones.Length; i++)
        {
          paths[i] = zones[i].Path;
        }
        ((IDrawingTrace)this).Draw(color, thickness, paths);
      }

      void IDrawingTrace.Draw(Color color, float thickness, GraphicsPath[] paths)
      {
        // One pen serves the whole array and is disposed after the last path.
        using (Pen pen = new Pen(color, thickness))
        {
          foreach (var path in paths)
          {
            Draw(pen, path);
          }
        }
      }

      /// <summary>
      /// Wraps the single path in a one-element array so it goes through the brush handling of the
      /// array overload.
      /// </summary>
      void IDrawingTrace.Fill(Color color, GraphicsPath path)
      {
        ((IDrawingTrace)this).Fill(color, new[] { path });
      }

      void IDrawingTrace.Fill(Color color, GraphicsPath[] paths)
      {
        // Passes a brush and a null pen, the reverse of the Draw overloads.
        using (Brush brush = new SolidBrush(color))
        {
          foreach (var path in paths)
          {
            m_g.PaintPath(brush, null, path);
          }
        }
      }

      void IDrawingTrace.Fill(Color color, RectangleF rect)
      {
        using (Brush brush = new SolidBrush(color))
          m_g.PaintRectangle(brush, null, rect.X, rect.Y, rect.Width, rect.Height);
      }

      void IDrawingTrace.Fill(Color color, RectangleF rect, DrawingTraceTransformType transformType)
      {
        // Same save, optional identity transform and restore as the rectangle Draw overload; with
        // any other transform type the rectangle is filled in the caller's current coordinates.
        var old = m_g.Save();
        if (transformType == DrawingTraceTransformType.UseIdentity)
        {
          var m = new Matrix();
          m.Reset();
          m_g.Transform = m;
        }

        ((IDrawingTrace)this).Fill(color, rect);

        m_g.Restore(old);
      }

      void IDrawingTrace.Add(Tree.GraphicalNode node, Tree.GraphicalLeaf leaf, RadialPoint point)
      {
        // Changes the tree, not the picture: the leaf gets its radial position and is appended to
        // the node's items, and no graphics is touched.
        leaf.RadialLocation = point;
        node.Items.Add(leaf);
      }

      void IDrawingTrace.Draw(IInvalidatedPairedRegionCollection invalidatedRegions)
      {
        // Both remaining members leave the drawing to the passed object, handing it the stored
        // graphics.
        invalidatedRegions.DrawInvalidatedRegions(m_g);
      }

      void IDrawingTrace.Draw(AppliedAnglesCalculator.GeometricalPie pie, Color color)
      {
        pie.Draw(m_g, color);
      }

      #region Private data

      private readonly IGraphicsEx m_g;

      #endregion
    }

    #endregion EnabledDrawingTrace

    #endregion

    #region Graphics management

    #region Wrappers for IGraphicsEx

    /// <summary>
    /// Stores g for later retrieval through DefaultGraphics.
    /// </summary>
    [Conditional("DRAWINGTRACE")]
    public static void SetDefaultGraphics(IGraphicsEx g)
    {
      s_defaultGraphics = g;
    }

    [Conditional("DRAWINGTRACE")]
    public static void SetDefaultGraphics(Graphics g)
    {
    }

    /// <summary>
    /// Clears the stored graphics and re-reads the enabled state from the assembly settings, so
    /// tracing follows the setting again after any Enable call.
    /// </summary>
    [Conditional("DRAWINGTRACE")]
    public static void Reset()
    {
      s_defaultGraphics = null;
      s_enable = AssemblySettings.Current.DrawingTrace;
    }

    #endregion

    #region Enabling the trace

    /// <summary>
    /// Not conditional, so this getter stays callable in any build; it returns null until
    /// SetDefaultGraphics stores a value.
    /// </summary>
    public static IGraphicsEx DefaultGraphics
    {
      get { return s_defaultGraphics; }
    }

    /// <summary>
    /// Enable(true) has effect only while AssemblySettings.Current.DrawingTrace is true; otherwise
    /// the flag is forced off.
    /// </summary>
    [Conditional("DRAWINGTRACE")]
    public static void Enable(bool enable)
    {
      if (!AssemblySettings.Current.DrawingTrace)
      {
        s_enable = false;
        return;
      }

      s_enable = enable;
    }

    #endregion

    #region Get corresponding trace

    /// <summary>
    /// Used only for Add, which needs no graphics, so the enabled trace is built with null.
    /// </summary>
    static IDrawingTrace GetTrace()
    {
      if (s_enable)
        return new EnabledDrawingTrace(null);

      return new DisabledDrawingTrace();
    }

    /// <summary>
    /// Checks the assembly setting as well as the flag, so it reports false as soon as the setting
    /// is off, whatever s_enable holds.
    /// </summary>
    public static bool IsEnabled
    {
      get
      {
        return AssemblySettings.Current.DrawingTrace && s_enable;
      }
    }

    /// <summary>
    /// A null g also yields the do-nothing trace, so drawing never reaches an EnabledDrawingTrace
    /// without graphics; every call allocates a new trace object.
    /// </summary>
    static IDrawingTrace GetTrace(IGraphicsEx g)
    {
      if (s_enable && g != null)
        return new EnabledDrawingTrace(g);

      return new DisabledDrawingTrace();
    }

    #endregion

    #endregion

    #region Drawing facilities
    
    #region drawing coordinates

    /// <summary>
    /// Each facade below follows one pattern: pick a trace for g, then forward the arguments
    /// unchanged.
    /// </summary>
    [Conditional("DRAWINGTRACE")]
    public static void DrawCoordinateSystem(IGraphicsEx g, PointF center)
    {
      var trace = GetTrace(g);
      trace.DrawCoordinateSystem(center);
    }

    #endregion

    #region draw cross

    [Conditional("DRAWINGTRACE")]
    public static void DrawCross(IGraphicsEx g, PointF center, float crossSize, Color color)
    {
      var trace = GetTrace(g);
      trace.DrawCross(center, crossSize, color);
    }
    #endregion
    #region Drawing rectangles and painting hit zones

    [Conditional("DRAWINGTRACE")]
    public static void Draw(IGraphicsEx g, Color color, float thickness, RectangleF rect)
    {
      var trace = GetTrace(g);
      trace.Draw(color, thickness, rect);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Draw(IGraphicsEx g, Color color, float thickness, RectangleF rect, DrawingTraceTransformType transformType)
    {
      var trace = GetTrace(g);
      trace.Draw(color, thickness, rect, transformType);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Draw(IGraphicsEx g, Color color, float thickness, SubHitTest[] zones)
    {
      var trace = GetTrace(g);
      trace.Draw(color, thickness, zones);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Draw(IGraphicsEx g, Color color, float thickness, GraphicsPath[] paths)
    {
      var trace = GetTrace(g);
      trace.Draw(color, thickness, paths);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Fill(IGraphicsEx g, Color color, GraphicsPath path)
    {
      var trace = GetTrace(g);
      trace.Fill(color, path);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Fill(IGraphicsEx g, Color color, GraphicsPath[] paths)
    {
      var trace = GetTrace(g);
      trace.Fill(color, paths);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Fill(IGraphicsEx g, Color color, RectangleF rect)
    {
      var trace = GetTrace(g);
      trace.Fill(color, rect);
    }

    [Conditional("DRAWINGTRACE")]
    public static void Fill(IGraphicsEx g, Color color, RectangleF rect, DrawingTraceTransformType transformType)
    {
      var trace = GetTrace(g);
      trace.Fill(color, rect, transformType);
    }

    #endregion

    #region Drawing items in a node

    [Conditional("DRAWINGTRACE")]
    public static void Add(Tree.GraphicalNode node, Tree.GraphicalLeaf leaf)
    {
    }

    [Conditional("DRAWINGTRACE")]
    public static void Add(Tree.GraphicalNode node, Tree.GraphicalLeaf leaf, RadialPoint point)
    {
      // Uses the graphics-free GetTrace, so the leaf is added only while tracing is enabled; when
      // disabled the node is left unchanged.
      GetTrace().Add(node, leaf, point);
    }

    #endregion

    #region Draw invalidation region

    [Conditional("DRAWINGTRACE")]
    public static void Draw(IGraphicsEx g, IInvalidatedPairedRegionCollection invalidatedRegions)
    {
      GetTrace(g).Draw(invalidatedRegions);
    }

    #endregion

    #region Draw angular zone

    /// <summary>
    /// The pie draws itself in the given color through the enabled trace; with tracing off or g
    /// null nothing happens.
    /// </summary>
    [Conditional("DRAWINGTRACE")]
    public static void Draw(IGraphicsEx g, AppliedAnglesCalculator.GeometricalPie pie, Color color)
    {
      GetTrace(g).Draw(pie, color);
    }

    #endregion

    #endregion
  }

  #endregion

  #endregion
}
