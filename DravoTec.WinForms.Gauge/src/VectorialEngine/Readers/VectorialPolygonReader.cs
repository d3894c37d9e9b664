/*
 * Parses an SVG polygon element into a VectorialPolygonState, which the reader keeps and exposes
 * through State. ProcessSvg first tags the state with the group id and then goes through every
 * attribute. The points attribute is normalized and turned into a PointF array by ReadPoints.
 * Every other attribute goes to the shared ProcessSvgAttribute.
 */
using System;
using System.Collections;
using System.Xml;
using System.Drawing;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	internal class VectorialPolygonReader: VectorialShapeReader
	{
		#region fields
		private VectorialPolygonState m_state;
		#endregion fields
		#region constructors
		public VectorialPolygonReader()
		{
			m_state = new VectorialPolygonState();
		}
		#endregion constructors
		#region Properties
		protected override VectorialShapeState State
		{
			get { return m_state; }
		}
		#endregion Properties

		#region protected methods

		public override void ProcessSvg(XmlReader xmlReader, GroupInfo groupInfo)
		{
			m_state.SetId(groupInfo.Id);
			if (!xmlReader.MoveToFirstAttribute())
				return;
			do
			{
				string name = xmlReader.Name;
				//newlines and tabs in the points attributes are treated as spaces, "\r\n" as one
				string val = xmlReader.Value.Replace("\r", string.Empty);
				// With the carriage return removed first, a Windows line break becomes a single
				// space, so "1,2\r\n3,4\t5,6" ends up as "1,2 3,4 5,6".
				val = val.Replace("\n", " ");
				val = val.Replace("\t", " ");
				switch (name)
				{

					case "points":
						ReadPoints(val);
						break;
					default:
						// Other attributes get the unnormalized xmlReader.Value, not val.
						ProcessSvgAttribute(xmlReader.Name, xmlReader.Value, groupInfo);
						break;

				}
			}
			//loop through the attributes
			while (xmlReader.MoveToNextAttribute());
		}
		#endregion

		private void ReadPoints(string pointsString)
		{
			int len = pointsString.Length;
			ArrayList points = new ArrayList();
			PointF pt = new PointF(0, 0);
			
			int position = 0;
			// ReadPoint advances position by ref, and the loop only ends once each call has moved
			// it to the end of the string. An empty string yields an empty Points array. Each call
			// also receives the point read before it.
			while (position < len)
			{
				pt = EngineUtils.ReadPoint(pointsString, ref  position, 'A', pt);
				points.Add(pt);
			}
			m_state.Points =(PointF[]) points.ToArray(typeof(PointF));
		}
	}
}
