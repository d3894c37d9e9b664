/*
 * Builds a texture brush from the image file named by Source and caches it until the source
 * changes or the object is disposed. Source arrives either as markup text through ParseValue or as
 * an object through SetValue. Any other property name is passed to the base class. The file is
 * read lazily, the first time CreateObject needs a brush.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal.Vector
{
	internal sealed class ImageBrush : VectorBrush, IXamlObject
	{
#region Methods

		public override object CreateObject(IGraphicsEx gx, Shape shape, float alpha, ref RectangleF bounds, float thickness, StrokeAttributes strokeAttr, ref bool changedItem, ref bool shouldDispose)
		{
			// The file is loaded only when no brush is cached, so it is read again after each
			// source change or Dispose.
			if(brush == null)
				brush = new TextureBrush(Image.FromFile(mSource));

			shouldDispose = false;
			return brush;
		} // CreateObject

		public override void Dispose()
		{
			if(brush != null)
			{
				brush.Dispose();
				brush = null;
			} // if
		} // Dispose

		public override bool ParseValue(string name, string val)
		{
			switch(name)
			{
				case "Source":
					mSource = val;
					break;
				default:
					return base.ParseValue(name, val);
			} // switch
			return true;
		} // ParseValue
		bool IXamlObject.ParseValue(string name, string val)
		{
			return ParseValue(name, val);
		} // IXamlObject.ParseValue

		public override bool SetValue(string name, object val)
		{
			switch (name)
			{
				case "Source":
					string source = val.ToString();
					// Setting the same path again keeps the cached brush. A null val throws
					// NullReferenceException at ToString.
					if(brush != null && source != mSource)
					{
						brush.Dispose();
						brush = null;
					} // if
					mSource = source;
					break;
				default:
					return base.SetValue(name, val);
			} // switch
			return true;
		} // SetValue
		bool IXamlObject.SetValue(string name, object val)
		{
			return SetValue(name, val);
		} // IXamlObject.SetValue
		/// <summary>
		/// Source is the only name reported as 1; every other name gets 0.
		/// </summary>
		public override int GetPropertyType(string name)
		{
			switch (name)
			{
				case "Source":
					return 1;
			} // switch
			return 0;
		} // GetPropertyType
		int IXamlObject.GetPropertyType(string name)
		{
			return GetPropertyType(name);
		} // IXamlObject.GetPropertyType
#endregion

		#region Data

			/// <summary>
			/// Owned here: handed out with shouldDispose false and released in Dispose or when
			/// Source changes.
			/// </summary>
			private TextureBrush brush;
			private string mSource;
			
		#endregion
	} // ImageBrush
} // SysaVo.WinForms.Internal.Vector
