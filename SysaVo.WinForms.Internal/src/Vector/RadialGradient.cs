/*
 * Fills an ellipse with a radial gradient. Its center and radii are fractions of the shape's
 * bounds, by default the middle of the shape with half its width and height. CreateState turns
 * these into pixel radii and the ellipse's bounding corners, and stores them in a
 * RadialGradientContext. CreateBrush then builds a PathGradientBrush over that ellipse using the
 * color blend.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using VectorUtils = SysaVo.WinForms.Internal.Vector.VectorUtils;


namespace SysaVo.WinForms.Internal.Vector
{
	internal sealed class RadialGradient : GradientBrushBase
	{
		#region Constructors

		public RadialGradient()
		{
			GradientOrigin = new PointF(0.5f, 0.5f);
			RadiusX = 0.5f;
			RadiusY = 0.5f;
			Reverse = true;
		} // RadialGradient

#endregion

#region Methods

		public override bool ParseValue(string name, string val)
		{
			switch (name)
			{
				// GradientOrigin is accepted and ignored, returning true so the base never sees
				// it; only Center moves the origin.
				case "GradientOrigin":
					break;
				case "Center":
					GradientOrigin = VectorUtils.ParsePointF(val);
					break;
				case "RadiusX":
					RadiusX = VectorUtils.ParseFloat(val);
					break;
				case "RadiusY":
					RadiusY = VectorUtils.ParseFloat(val);
					break;
				default:
					return base.ParseValue(name, val);
			} // switch
			return true;
		} // ParseValue

		public override bool SetValue(string name, object val)
		{
			switch (name)
			{
				case "Center":
					GradientOrigin = (PointF) val;
					break;
				case "RadiusX":
					// Convert.ToSingle accepts any numeric type or a numeric string.
					RadiusX = Convert.ToSingle(val);
					break;
				case "RadiusY":
					RadiusY = Convert.ToSingle(val);
					break;
				default:
					return base.SetValue(name, val);
			} // switch
			return true;
		} // SetValue

		public override Brush CreateBrush(IGraphicsEx gx, System.Drawing.Drawing2D.ColorBlend colorBlend, GradientBrushBase.GradientState objInfo, Matrix matrix, float opacity)
		{
			// The cast needs a state made by this class's CreateState; any other state type throws
			// InvalidCastException.
			RadialGradientContext info = (RadialGradientContext) objInfo;
			float width = info.RadiusX * 2;
			float height = info.RadiusY * 2;

			// A zero or negative horizontal size yields no brush; the height is not checked here.
			if (width <= 0)
				return null;

			GraphicsPath path = new GraphicsPath();
			// Start is the top-left corner of the ellipse's bounding box, so the box spans Start
			// to Start plus twice the radii.
			path.AddEllipse(objInfo.Start.X, objInfo.Start.Y, width, height);
			PathGradientBrush br = new PathGradientBrush(path);
			// When Start or End no longer match their initial values, the focus is set explicitly
			// to the ellipse centre, Start plus the radii.
			if (objInfo.Start != objInfo.InitialStart || objInfo.End != objInfo.InitialEnd)
				br.CenterPoint = new PointF(objInfo.Start.X + info.RadiusX, objInfo.Start.Y + info.RadiusY);
			br.InterpolationColors = colorBlend;
			if (matrix != null)
				br.Transform = matrix;
			// The path is needed only to construct the brush.
			path.Dispose();

			return br;
		} // CreateBrush

		protected override GradientBrushBase.GradientState CreateState(IGraphicsEx gx, Internal.Vector.Shape shape, ref RectangleF rcShape)
		{
			// Example: a rectangle at (10, 20) sized 200 by 100 with the defaults gives radii 100
			// and 50, centre (110, 70), Start (10, 20) and End (210, 120).
			float radiusX = rcShape.Width  * RadiusX;
			float radiusY = rcShape.Height * RadiusY;

			RadialGradientContext objInfo = new RadialGradientContext(this, radiusX, radiusY);
			
			float cx = rcShape.Left + rcShape.Width  * GradientOrigin.X;
			float cy = rcShape.Top  + rcShape.Height * GradientOrigin.Y;
			objInfo.Start = new PointF(cx - radiusX, cy - radiusY);
			objInfo.End   = new PointF(cx + radiusX, cy + radiusY);
			// Span and Length both take the horizontal radius, and the offset starts at zero.
			objInfo.Span   = radiusX;
			objInfo.Length = radiusX;
			objInfo.Offset = 0f;
			return objInfo;
		} // CreateState

		#endregion

		#region Internal class

		/// <summary>
		/// Carries the pixel radii computed for one shape alongside the base gradient state.
		/// </summary>
		internal class RadialGradientContext : GradientBrushBase.GradientState
		{
			public float RadiusX;
			public float RadiusY;

			public RadialGradientContext(GradientBrushBase brush, float radiusX, float radiusY)
				: base(brush)
			{
				this.RadiusX = radiusX;
				this.RadiusY = radiusY;
			} // RadialGradientContext
		} // class RadialGradientContext
		#endregion

#region Data

			/// <summary>
			/// These are fractions of the shape bounds; CreateState scales them into pixels.
			/// </summary>
			public PointF GradientOrigin;
			public float RadiusX;
			public float RadiusY;

		#endregion
	} // RadialGradient
} // SysaVo.WinForms.Internal.Vector
