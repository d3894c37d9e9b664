/*
 * Holds a width/height float pair that only its constructors set, converts implicitly to
 * System.Drawing.SizeF, and compares by exact component equality; the TypeConverter attribute
 * routes design-time conversion to GfxSizeFTypeConverter, and NotifyParentProperty on both
 * properties marks them as parts of the owning property in the designer.
 */
using DravoTec.WinForms.Gauge.Designer;
using System;
using System.ComponentModel;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.Internal
{
	[TypeConverter(typeof(GfxSizeFTypeConverter))]
	public struct GfxSizeF
	{
		float m_width;
		float m_height;

		public static GfxSizeF Empty;

		public GfxSizeF(SizeF size) : this(size.Width, size.Height) { }
		public GfxSizeF(float width,float height)
		{
			m_width = width;
			m_height = height;
		}
		static GfxSizeF()
		{
			GfxSizeF.Empty = new GfxSizeF(0.0f, 0.0f);
		}

		[NotifyParentProperty(true)]
		public float Width { get { return m_width; } }
		[NotifyParentProperty(true)]
		public float Height { get { return m_height; } }

		public static implicit operator SizeF(GfxSizeF size)
		{
			return new SizeF(size.Width, size.Height);
		}

		public static bool operator ==(GfxSizeF lhs, GfxSizeF rhs)
		{
			return lhs.Width == rhs.Width && lhs.Height == rhs.Height;
		}
		public static bool operator !=(GfxSizeF lhs, GfxSizeF rhs)
		{
			return !(lhs == rhs);
		}
		public override bool Equals(object obj)
		{
			if(obj is SizeF)
				return this.Equals(new GfxSizeF((SizeF)obj));
			return (obj is GfxSizeF && this == (GfxSizeF)obj);
		}
		/// <summary>
		/// Summing the component hashes gives equal sizes equal hashes, but swapped values such as
		/// 3x5 and 5x3 also hash the same.
		/// </summary>
		public override int GetHashCode()
		{
			return (m_width.GetHashCode() + m_height.GetHashCode());
		}
	}
}
