using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// An object the markup parser can build: attributes arrive as text through ParseValue or as
	/// typed values through SetValue, child elements and text through AddChild, and attached
	/// properties of a child through the parent's HandleChildValue. Each call returns false for a
	/// name or child it does not take.
	/// </summary>
	public interface IXamlObject
	{
		/// <summary>
		/// The object this one was parsed under; bindings fall back to it for attached values.
		/// </summary>
		object Parent { get; set; }

		/// <summary>
		/// The rectangle the object was last arranged into.
		/// </summary>
		RectangleF BoundsArrange { get; }

		bool ParseValue(string name, string value);

		bool SetValue(string name, object value);

		bool AddChild(object child);

		bool HandleChildValue(object child, string name, object value);

		/// <summary>
		/// A non-zero code marks a property that needs special handling (ImageBrush gives 1 for its
		/// Source); 0 means a plain value.
		/// </summary>
		int GetPropertyType(string name);
	}
}
