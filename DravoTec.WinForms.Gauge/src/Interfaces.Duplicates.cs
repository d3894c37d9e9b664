// Second copies of IAppliedAnglesInput (built from AppliedAnglesInput.cs) and IDrawingTrace (built from
// DrawingTrace.cs), moved here from Interfaces.cs. This file is left out of the build in the project file.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// Inputs for computing the angles actually applied to a radial scale. StartAngle and
    /// SweepAngle are read together with the scale they belong to.
    /// </summary>
    internal interface IAppliedAnglesInput
    {
        float StartAngle { get; }
        float SweepAngle { get; }
        RadialScale RelatedScale { get; }
    }

    /// <summary>
    /// Draws debugging overlays. The overload taking a DrawingTraceTransformType draws the same
    /// shapes as the plain overload, under a chosen transform.
    /// </summary>
    internal interface IDrawingTrace
    {
        void DrawCoordinateSystem(PointF center);
        void DrawCross(PointF center, float crossSize, Color color);
        void Draw(Color color, float thickness, RectangleF rect);
        void Draw(Color color, float thickness, Tree.SubHitTest[] zones);
        void Draw(Color color, float thickness, GraphicsPath[] paths);
        void Draw(Color color, float thickness, RectangleF rect, DrawingTraceTransformType transformType);
        void Fill(Color color, GraphicsPath path);
        void Fill(Color color, GraphicsPath[] paths);
        void Fill(Color color, RectangleF rect);
        void Fill(Color color, RectangleF rect, DrawingTraceTransformType transformType);
        void Draw(Tree.IInvalidatedPairedRegionCollection invalidatedRegions);
        void Draw(AppliedAnglesCalculator.GeometricalPie pie, Color color);
        void Add(Tree.GraphicalNode node, Tree.GraphicalLeaf leaf, RadialPoint point);
    }
}
