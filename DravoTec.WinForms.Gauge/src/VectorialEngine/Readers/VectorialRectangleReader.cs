/*
 * Parses an SVG rect element into a VectorialRectangleState. The x, y, width, height, rx and ry
 * attributes are read into a local rectangle and rounding size, and all other attributes go to the
 * shared shape handling. After the loop the rectangle is always stored, and the rounding size is
 * stored only if a radius was given.
 */
using System.Xml;
using System.Drawing;
using System.Globalization;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	internal class VectorialRectangleReader : VectorialShapeReader
	{
		#region fields
		private VectorialRectangleState m_state;
		#endregion fields
		#region constructors
		public VectorialRectangleReader()
		{
			m_state = new VectorialRectangleState();
		}
		#endregion constructors
		#region Properties
		protected override VectorialShapeState State
		{
			get { return m_state; }
		}
		#endregion Properties


		public override void ProcessSvg(XmlReader xmlReader, GroupInfo groupInfo)
		{
			m_state.SetId(groupInfo.Id);
			if (!xmlReader.MoveToFirstAttribute())
				return;
			// Both locals start Empty, so any attribute that is absent stays 0; a rect with only
			// width and height sits at (0,0).
			RectangleF rect = RectangleF.Empty;
			SizeF round = SizeF.Empty;
			do
			{
				string val = xmlReader.Value;
				switch (xmlReader.Name)
				{
					case "x":
						// Parsing with the invariant culture reads "1.5" the same on any locale. A
						// non-numeric value throws FormatException and aborts the element.
						rect.X = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "y":
						rect.Y = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "width":
						rect.Width = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "height":
						rect.Height = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "rx":
						round.Width = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "ry":
						round.Height = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					default:
						// Other attributes go to the shared shape handling.
						ProcessSvgAttribute(xmlReader.Name, xmlReader.Value, groupInfo);
						break;
				}
			}
			//loop through the attributes
			while (xmlReader.MoveToNextAttribute());
			// RoundSize is left untouched when rx and ry are both missing or 0. For example, rx=4
			// alone gives (4,4), and rx=3 with ry=5 gives (3,5).
			m_state.Rect = rect;
			// As in SVG, a corner radius given on one axis only applies to both.
			if (!round.IsEmpty)
				m_state.RoundSize = new SizeF(round.Width == 0 ? round.Height : round.Width, round.Height == 0 ? round.Width : round.Height);
		}
	}
}
