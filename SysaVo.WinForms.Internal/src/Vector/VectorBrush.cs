using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// A brush description from markup that a shape turns into a GDI+ object at each paint.
	/// </summary>
	public abstract class VectorBrush : XamlObject
	{
		protected VectorBrush()
		{
		}

		/// <summary>
		/// Builds the object for a shape painted into bounds at the given opacity. A thickness of
		/// -1 asks for a fill Brush; any other thickness asks for a Pen of that width, with the
		/// stroke attributes applied when given. changedItem is set when the pen carries a brush
		/// of its own that the caller must free with it; shouldDispose tells the caller whether it
		/// owns the returned object or the brush keeps it cached.
		/// </summary>
		public abstract object CreateObject(IGraphicsEx gx, Shape shape, float alpha, ref RectangleF bounds, float thickness, StrokeAttributes strokeAttr, ref bool changedItem, ref bool shouldDispose);

		/// <summary>
		/// Frees the cached GDI+ objects; the brush can still create new ones afterwards.
		/// </summary>
		public abstract void Dispose();
	}
}
