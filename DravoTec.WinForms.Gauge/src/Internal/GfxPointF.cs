/*
 * Holds an X/Y float pair that only its constructors set, converts implicitly to
 * System.Drawing.PointF for drawing calls, and compares by exact component equality; the
 * TypeConverter attribute routes design-time conversion to GfxPointFTypeConverter.
 */
using DravoTec.WinForms.Gauge.Designer;
using System;
using System.ComponentModel;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.Internal
{
	[TypeConverter(typeof(GfxPointFTypeConverter))]
	public struct GfxPointF
	{
		float m_x;
		float m_y;

		public static GfxPointF Empty;

		public GfxPointF(PointF pt) : this(pt.X, pt.Y) { }
		public GfxPointF(float x, float y)
		{
			m_x = x;
			m_y = y;
		}
		static GfxPointF()
		{
			GfxPointF.Empty = new GfxPointF(0.0f, 0.0f);
		}

		[NotifyParentProperty(true)]
		public float X { get { return m_x; } }
		[NotifyParentProperty(true)]
		public float Y { get { return m_y; } }

		public static implicit operator PointF(GfxPointF pt)
		{
			return new PointF(pt.X, pt.Y);
		}

		public static bool operator ==(GfxPointF lhs, GfxPointF rhs)
		{
			return lhs.X == rhs.X && lhs.Y == rhs.Y;
		}
		public static bool operator !=(GfxPointF lhs, GfxPointF rhs)
		{
			return !(lhs == rhs);
		}
		/// <summary>
		/// A boxed PointF is wrapped and compared by its components, so a GfxPointF and a PointF
		/// with the same X and Y count as equal here.
		/// </summary>
		public override bool Equals(object obj)
		{
			if(obj is PointF)
				return this.Equals(new GfxPointF((PointF)obj));
			return (obj is GfxPointF && this == (GfxPointF)obj);
		}
		public override int GetHashCode()
		{
			return (m_x.GetHashCode() + m_y.GetHashCode());
		}
	}
}
