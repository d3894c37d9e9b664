/*
 * Paints one color as either a GDI+ SolidBrush for fills or a Pen for strokes. A thickness of -1
 * selects the fill brush; any other value becomes the pen width. The created object is cached and
 * reused while alpha and thickness stay the same, and it stays owned by this instance.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal.Vector
{
	public sealed class SolidColorBrush : VectorBrush
	{
		#region Constructors

		public SolidColorBrush() : base()
		{
			thickness = -2;
		} // SolidColorBrush

		public SolidColorBrush(Color color) : base()
		{
			this.color = color;
		} // SolidColorBrush
		#endregion
		#region Methods

		public override object CreateObject(IGraphicsEx gx, Shape shape, float alpha, ref RectangleF bounds, float thickness, StrokeAttributes strokeAttr, ref bool changedItem, ref bool shouldDispose)
		{
			shouldDispose = false;
			if (createdBrush != null)
			{
				// A change in alpha or thickness disposes the cached object and builds a new one.
				if (alpha == this.alpha && thickness == this.thickness)
					return createdBrush;
				Dispose();
			} // if

			this.alpha = alpha;
			this.thickness = thickness;
			if(thickness == -1)
			{
				// alpha scales the color's own alpha and the result is truncated: 0.5 with A = 255
				// gives 127.
				createdBrush = new SolidBrush(Color.FromArgb((int) (alpha * this.color.A), (int) this.color.R, (int) this.color.G, (int) this.color.B));
			}
			else
			{
				Pen pen = new Pen(Color.FromArgb((int) (alpha * this.color.A), (int) this.color.R, (int) this.color.G, (int) this.color.B), thickness);
				// Stroke attributes are applied only to pens, never to the fill brush.
				if(strokeAttr != null)
					VectorUtils.ApplyStrokeAttributes(pen, strokeAttr);
				createdBrush = pen;
			} // else
			return createdBrush;
		} // CreateObject

		public override void Dispose()
		{
			// The cache may hold a Brush or a Pen, so it is disposed through IDisposable, and a
			// null cache is skipped.
			IDisposable disposable = createdBrush as IDisposable;
			if (disposable != null)
				disposable.Dispose();
			createdBrush = null;
		} // Dispose
		#endregion

		#region Data

			private Color color;
			private object createdBrush;
			private float alpha;
			private float thickness;

		#endregion
	} // SolidColorBrush
} // SysaVo.WinForms.Internal.Vector
