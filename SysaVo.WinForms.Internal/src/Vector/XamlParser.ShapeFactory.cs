/*
 * Supplies an XML resolver that hands back one in-memory stream for every entity. It also defines
 * a blur bitmap effect that reads its settings from XAML attributes and reports them as SVG filter
 * strings selected by a parameter code.
 */
using System;
using System.Xml;

namespace SysaVo.WinForms.Internal.Vector
{
	internal class MemoryXmlResolver : XmlResolver
	{
		System.IO.Stream m_stream;
		public MemoryXmlResolver()
		{
			m_stream = new System.IO.MemoryStream();
		}

		public override System.Net.ICredentials Credentials
		{
			set {}
		}

		/// <summary>
		/// The same stream is returned whatever the URI, role or requested type.
		/// </summary>
		public override object GetEntity(Uri absoluteUri, string role, Type ofObjectToReturn)
		{
			return m_stream;
		}
	}

	class BitmapEffect : XamlObject
	{
		public BitmapEffect() { }
		protected virtual string EffectString(bool name, int param)
		{
			return "";
		}
	}
	sealed class BlurBitmapEffect : BitmapEffect
	{
		private double m_radius;
		private double m_offsetX;
		private double m_offsetY;
		private bool m_merge;
		private string m_source;

		public override bool ParseValue(string name, string value)
		{
			switch (name)
			{
				case "R":
				case "Radius":
					m_radius = VectorUtils.ParseDouble(value);
					return true;
				case "OffsetX":
					m_offsetX = VectorUtils.ParseDouble(value);
					return true;
				case "OffsetY":
					m_offsetY = VectorUtils.ParseDouble(value);
					return true;
				case "Merge":
					// bool.Parse accepts only True or False, ignoring case and surrounding
					// whitespace, and throws FormatException for anything else.
					m_merge = bool.Parse(value);
					return true;
				case "Source":
					m_source = value;
					return true;
			}

			return false;
		}

		protected override string EffectString(bool name, int param)
		{
			// Codes -3 to 1 return the source, the merge flag (an empty string or null), the
			// offset, the element name, and the stdDeviation attribute name or radius value.
			// Offsets of 2 and 3 give "2,3", and zero offsets give null.
			switch (param)
			{
				case -3: return m_source;
				case -2: return m_merge ? "" : null;
				case -1:
					if (m_offsetX == 0 && m_offsetY == 0)
						return null;
					return m_offsetX.ToString() + "," + m_offsetY.ToString();
				case 0: return "feGaussianBlur";
				case 1: return name ? "stdDeviation" : m_radius.ToString();
			}
			return null;
		}
	}
}
