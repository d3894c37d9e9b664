/*
 * Renders a geometry shape once into a bitmap the size of the viewbox and wraps that bitmap in a
 * tiling texture brush, which it keeps and reuses across calls. ParseValue supplies the viewbox
 * and SetValue supplies the drawing, and both must be set before CreateObject runs. CreateObject
 * rebuilds the cached brush only when the requested alpha or the drawing's Fill differs from the
 * last build. The caller is told not to dispose the result, because this object releases it on a
 * rebuild or in Dispose.
 */
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
	internal sealed class DrawingBrush : VectorBrush, IXamlObject
	{
		#region Methods

		public override object CreateObject(IGraphicsEx gx, Shape shape, float alpha, ref RectangleF bounds, float thickness, StrokeAttributes strokeAttr, ref bool changedItem, ref bool shouldDispose)
		{
			// Fill is compared by reference, so swapping in a different brush object triggers a
			// rebuild even if it paints the same way.
			if (createdBrush != null &&
				(opacity != alpha ||
				lastFill != drawing.Fill))
			{
				createdBrush.Dispose();
				createdBrush = null;
			}

			if (createdBrush == null)
			{
				opacity = alpha;
				lastFill = drawing.Fill;

				SizeF size = this.Box.Size;
				// ToSize truncates, so a viewbox of 10.7 by 4.2 gives a 10 by 4 bitmap; only the
				// viewbox size is used, never its position.
				Size s = size.ToSize();
				Image image = null;
				Bitmap bitmap = new Bitmap(s.Width, s.Height);

				IGraphicsEx igx = GraphicsEx.FromImage(bitmap);
				if (igx != null)
				{
					// Clearing to transparent lets areas the drawing does not cover show through
					// in every tile.
					igx.PaintRectangle(Brushes.Transparent, Pens.Transparent, 0, 0, s.Width, s.Height);
					// The drawing is painted scaled into the whole bitmap, from the origin.
					drawing.PaintShape(igx, new RectangleF(PointF.Empty, s));
					image = bitmap;
				}

				// Tile wrap repeats the bitmap across the whole filled area.
				createdBrush = new TextureBrush(image, System.Drawing.Drawing2D.WrapMode.Tile);
				if (igx != null)
					igx.Dispose();
				image.Dispose();
			} // if
			// The brush stays owned by this object and is disposed here on a rebuild or in
			// Dispose.
			shouldDispose = false;
			return createdBrush;
		} // CreateObject

		public override void Dispose()
		{
			if (createdBrush != null)
			{
				createdBrush.Dispose();
				createdBrush = null;
			}
		} // Dispose

		public override bool ParseValue(string name, string val)
		{
			switch (name)
			{
				case "Viewbox":
					this.Box = VectorUtils.ParseRectangleF(val);
					break;
				default:
					return false;
			} // switch
			return true;
		} // ParseValue
		/// <summary>
		/// Calls made through IXamlObject are forwarded to the public override, so both paths share
		/// one implementation.
		/// </summary>
		bool IXamlObject.ParseValue(string name, string val)
		{
			return ParseValue(name, val);
		} // IXamlObject.ParseValue

		public override bool SetValue(string name, object val)
		{
			switch (name)
			{
				case "Drawing":
					drawing = (GeometryShape) val;
					break;
				default:
					return false;
			} // switch
			return true;
		} // SetValue
		bool IXamlObject.SetValue(string name, object val)
		{
			return SetValue(name, val);
		} // IXamlObject.SetValue
		#endregion

		#region Data

			private RectangleF Box;
			private GeometryShape drawing = null;
			private Brush createdBrush;
			private float opacity;
			private Brush lastFill;
			
		#endregion
	} // DrawingBrush
} // SysaVo.WinForms.Internal.Vector
