/*
 * Reads an SVG circle element's attributes into a VectorialCircleState. cx and cy become the
 * center, r is doubled into a square size, and any other attribute goes to the base reader's
 * shared attribute handling. The group's id is set first, so an id attribute on the element
 * replaces it.
 */
using System.Drawing;
using System.Globalization;
using System.Xml;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	internal class VectorialCircleReader : VectorialShapeReader
	{
		public VectorialCircleReader()
		{
			m_state = new VectorialCircleState();
		}

		public override void ProcessSvg(XmlReader xmlReader, GroupInfo groupInfo)
		{
			m_state.SetId(groupInfo.Id);

			// With no attributes the method returns here, and Center and Size are left as they
			// were.
			if (!xmlReader.MoveToFirstAttribute())
				return;

			PointF center = PointF.Empty;
			SizeF size = SizeF.Empty;

			do
			{
				switch(xmlReader.Name)
				{
					case "cx":
						center.X = float.Parse(xmlReader.Value, CultureInfo.InvariantCulture);
						break;
					case "cy":
						center.Y = float.Parse(xmlReader.Value, CultureInfo.InvariantCulture);
						break;
					case "r":
						// A radius of 5 gives a 10 by 10 size, so width and height are always
						// equal.
						size.Width = size.Height = float.Parse(xmlReader.Value, CultureInfo.InvariantCulture) * 2;
						break;
					default:
						ProcessSvgAttribute(xmlReader.Name, xmlReader.Value, groupInfo);
						break;
				}
			}
			while(xmlReader.MoveToNextAttribute());

			m_state.Center = center;
			m_state.Size = size;
		}

		protected override VectorialShapeState State
		{
			get
			{
				return m_state;
			}
		}

		private VectorialCircleState m_state;
	}
}
