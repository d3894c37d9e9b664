using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// Base of the parsed markup objects. Every member refuses by default, so a derived class
	/// handles the names it knows and passes the rest to its base.
	/// </summary>
	public abstract class XamlObject : IXamlObject
	{
		private object m_parent;

		protected XamlObject()
		{
		}

		public object Parent
		{
			get { return m_parent; }
			set { m_parent = value; }
		}

		/// <summary>
		/// Empty unless the object is laid out; Shape returns its last arrange rectangle.
		/// </summary>
		public virtual RectangleF BoundsArrange
		{
			get { return RectangleF.Empty; }
		}

		public virtual bool ParseValue(string name, string value)
		{
			return false;
		}

		public virtual bool SetValue(string name, object value)
		{
			return false;
		}

		public virtual bool AddChild(object child)
		{
			return false;
		}

		public virtual bool HandleChildValue(object child, string name, object value)
		{
			return false;
		}

		public virtual int GetPropertyType(string name)
		{
			return 0;
		}

		/// <summary>
		/// A short text naming the object; derived classes add their values, for example
		/// "Rotate 45 Center...".
		/// </summary>
		public virtual string GetDescription()
		{
			return GetType().Name;
		}
	}
}
