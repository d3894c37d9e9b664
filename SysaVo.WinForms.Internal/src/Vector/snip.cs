/*
 * Holds plain settings passed to stroke and shape painting: line caps, line join and miter limit
 * for strokes, and the paint flags for a paint call.
 */
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal.Vector
{
	public class StrokeAttributes
	{
		public float MiterLimit;

		public PenLineCap StartLineCap;

		public PenLineCap EndLineCap;

		public PenLineJoin LineJoin;

		public StrokeAttributes()
		{
			this.MiterLimit=-1f;
		}
	}

	#region ShapePaintInfo Public Class
	public class ShapePaintInfo
	{
		public DataTemplatePaintFlags PaintFlags;

		public ShapePaintInfo()
		{
		}
	}
	#endregion ShapePaintInfo Public Class
}
