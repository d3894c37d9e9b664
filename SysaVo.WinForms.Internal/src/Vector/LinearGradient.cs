/*
 * Describes a linear gradient between two points. By default the points are fractions of the
 * shape's bounds; setting MappingMode to Absolute makes them plain coordinates. CreateState
 * resolves the points against the shape rectangle. CreateBrush then turns that state and a color
 * blend into a drawing brush. ParseValue accepts both full property names and one-letter short
 * names.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using VectorUtils = SysaVo.WinForms.Internal.Vector.VectorUtils;

namespace SysaVo.WinForms.Internal.Vector
{
	internal sealed class LinearGradient : GradientBrushBase
	{
#region Constructors

		public LinearGradient() : base()
		{
			// The default runs diagonally from the top-left to the bottom-right corner of the
			// shape.
			StartPoint = new PointF(0, 0);
			EndPoint = new PointF(1, 1);
		}

#endregion

#region Methods

		public override bool ParseValue(string name, string val)
		{
			switch (name)
			{
				case "MappingMode":
				case "M":
					// Only the exact, case-sensitive text Absolute selects absolute mode; any
					// other value means relative.
					mAbsoluteCoords = val == "Absolute";
					break;
				case "StartPoint":
				case "S":
					StartPoint = VectorUtils.ParsePointF(val);
					break;
				case "EndPoint":
				case "E":
					EndPoint = VectorUtils.ParsePointF(val);
					break;
				case "WrapMode":
				case "W":
					// Enum.Parse is case-sensitive and throws ArgumentException for an unknown
					// name. The flag keeps the brush's own default wrap mode unless one was given.
					mWrapMode = (WrapMode) Enum.Parse(typeof (WrapMode), val);
					bWrapModeSpecified = true;
					break;
				default:
					return base.ParseValue(name, val);
			}
			return true;
		} // ParseValue

		public override bool SetValue(string name, object val)
		{
			return base.SetValue(name, val);
		} // SetValue

		public override Brush CreateBrush(IGraphicsEx gx, System.Drawing.Drawing2D.ColorBlend colorBlend, GradientBrushBase.GradientState objInfo, Matrix matrix, float opacity)
		{
			PointF start = objInfo.Start;
			PointF end   = objInfo.End;
			// A blend with no colors yields no brush, and a single color needs no gradient.
			if(colorBlend != null)
			{
				Color[] colors = colorBlend.Colors;
				if(colors.Length == 0) return null;
				if(colors.Length == 1)
					return new SolidBrush(colors[0]);
			}
			// A dirty state uses the custom FixedLinearBrush, which is the only path that receives
			// opacity. Otherwise a GDI+ LinearGradientBrush is built.
			if(objInfo.Dirty)
			{
				GraphicsEx.FixedLinearBrush br = new GraphicsEx.FixedLinearBrush(start, end, colorBlend);
				if(matrix != null)
					br.Transform = matrix;
				br.Opacity = opacity;
				return br;
			}
			else
			{
				// Equal points give the gradient no direction, so the start color is used as a
				// solid fill.
				if(start == end)
					return new SolidBrush(objInfo.StartColor);
				LinearGradientBrush br = new LinearGradientBrush(start, end, objInfo.StartColor, objInfo.EndColor);
				if(bWrapModeSpecified)
					br.WrapMode = mWrapMode;
				if(colorBlend != null)
					br.InterpolationColors = colorBlend;
				if(matrix != null)
					br.Transform = matrix;
				return br;
			}
		} // CreateBrush

		protected override GradientBrushBase.GradientState CreateState(IGraphicsEx gx, Internal.Vector.Shape shape, ref RectangleF rcShape)
		{
			// Example: StartPoint (0.25, 0) on a rectangle at (10, 20) sized 100 by 40 gives
			// (0.25*100+10, 0*40+20) = (35, 20).
			PointF start = new PointF(StartPoint.X * rcShape.Width + rcShape.Left, StartPoint.Y * rcShape.Height + rcShape.Top);
			PointF end   = new PointF(EndPoint.X   * rcShape.Width + rcShape.Left, EndPoint.Y   * rcShape.Height + rcShape.Top);
			GradientBrushBase.GradientState objInfo = new GradientBrushBase.GradientState(this, start, end);
			if(mAbsoluteCoords)
			{
				// In absolute mode the stored points are used unchanged; the scaled values reach
				// only the state constructor.
				objInfo.Start = StartPoint;
				objInfo.End   = EndPoint;
			}
			else
			{
				objInfo.Start = start;
				objInfo.End   = end;
			} // else
			objInfo.Ready = true;
			return objInfo;
		} // CreateState

#endregion

#region Data

			private bool mAbsoluteCoords;
			private WrapMode mWrapMode;
			private bool bWrapModeSpecified;
#endregion
	} // LinearGradient
} // SysaVo.WinForms.Internal.Vector
