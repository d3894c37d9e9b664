using System.Drawing;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal
{
	/// <summary>
	/// The IGraphicsEx members that the measuring class gets in this part: the transforms, which
	/// like TranslateTransform go to the measuring Graphics only (the bounds stay in the
	/// coordinates passed to the draw calls), the pie and the rotated string anchored by its
	/// alignment.
	/// </summary>
	public sealed partial class MeasureBoundsGraphics
	{
		public void MultiplyTransform(Matrix matrix, MatrixOrder matrixOrder)
		{
			Graphics.MultiplyTransform(matrix, matrixOrder);
		}

		public void RotateTransform(float angle, MatrixOrder matrixOrder)
		{
			Graphics.RotateTransform(angle, matrixOrder);
		}

		public void ScaleTransform(float sx, float sy, MatrixOrder matrixOrder)
		{
			Graphics.ScaleTransform(sx, sy, matrixOrder);
		}

		public void ResetTransform()
		{
			Graphics.ResetTransform();
		}

		/// <summary>
		/// As with DrawArc, the whole ellipse rectangle is included whatever the angles are.
		/// </summary>
		public void PaintPie(Brush brush, Pen pen, Rectangle r, double startAngle, double sweepAngle)
		{
			MeasureRectangle(r);
		}

		/// <summary>
		/// The pivot is the anchor that GraphicsEx uses for the same call: the centre, the far
		/// edge (also for near alignment under right-to-left) or the near edge, per alignment.
		/// </summary>
		public void DrawStringAngle(string s, Font font, Brush brush, RectangleF rect, StringFormat format, float angle)
		{
			float x, y;
			if (format.Alignment == StringAlignment.Center)
				x = rect.X + (rect.Width + 1) / 2;
			else if (format.Alignment != StringAlignment.Near || (format.FormatFlags & StringFormatFlags.DirectionRightToLeft) != 0)
				x = rect.Right;
			else
				x = rect.X;

			if (format.LineAlignment == StringAlignment.Center)
				y = rect.Y + (rect.Height + 1) / 2;
			else if (format.LineAlignment != StringAlignment.Near)
				y = rect.Bottom;
			else
				y = rect.Y;

			DrawStringAngle(s, font, brush, rect, format, angle, new PointF(x, y));
		}
	}
}
