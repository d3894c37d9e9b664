/*
 * Implements an SVG linear gradient as a GDI+ brush. Process reads the x1, y1, x2 and y2
 * attributes and the gradient stops, applies any transform and rounds the two points. CreateBrush
 * then stretches that gradient line to the bounds of the shape being filled, through
 * ComputeAdjustedStartAndEndPoints, and builds a LinearGradientBrush from the adjusted color
 * blend. The nested Segment and Intersection types describe the line as y = slope * x + intercept
 * and order points along it. Start and End are also saved and loaded through the property-manager
 * hooks.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Reflection;
using System.Drawing.Drawing2D;
using System.Collections;
using System.Xml;
using System.Globalization;
using System.Drawing;
using System.Security.Cryptography;
using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	[Obfuscation(Exclude=true)]
	internal sealed class VectorialLinearBrush : VectorialBrush, IPropertyManagerContainer
	{
		#region Constructors

		public VectorialLinearBrush()
		{
		}

		#endregion

		public override PointF Start
		{
			get
			{ 
				return m_start;
			}
		}

		public override PointF End
		{
			get
			{
				return m_end;
			}
		}

		/// <summary>
		/// Stretches the gradient line over the shape bounds. It returns false and leaves the raw
		/// Start and End when neither point lies inside the bounds.
		/// </summary>
		public override bool ComputeAdjustedStartAndEndPoints(VectorialShape shape, out PointF ptStart, out PointF ptEnd)
		{
			ptStart = Start;
			ptEnd = End; 

			RectangleF bounds = shape.Bounds;

			bool startBelongs = bounds.Contains(Start);
			bool endBelongs = bounds.Contains(End);

			if (!startBelongs && !endBelongs)
				return false;

			// horziontal line?
			if (Start.Y == End.Y)
			{
				// Horizontal case: each endpoint inside the bounds moves to the left or right
				// edge, keeping the gradient direction. Example: bounds X 0..100, Start (20,5) and
				// End (80,5) give (0,5) and (100,5).
				PointF mask_left = new PointF(bounds.X, Start.Y);
				PointF mask_right = new PointF(bounds.X + bounds.Width, End.Y);				
				if (startBelongs)
					ptStart = (Start.X < End.X)?mask_left:mask_right;
				if (endBelongs)
					ptEnd = (Start.X < End.X)?mask_right:mask_left;
			}					
			// vertical line ?
			else if (Start.X == End.X)
			{
				// The vertical case works the same way with the top and bottom edges.
				PointF mask_up = new PointF(Start.X, bounds.Y);
				PointF mask_down = new PointF(End.X, bounds.Y + bounds.Height);				
				if (startBelongs)
					ptStart = (Start.Y < End.Y)?mask_up:mask_down;
				if (endBelongs)
					ptEnd = (Start.Y < End.Y)?mask_down:mask_up;
			}					
			else
			{
				// General case: each corner is projected onto the line through a perpendicular,
				// and the extreme points along the line become the new ends. Example: bounds
				// (0,0,10,10), Start (2,2), End (8,8) give slope 1 and intercept 0; corners (0,0)
				// and (10,10) project onto themselves, while (10,0) and (0,10) both project onto
				// (5,5).
				float slope = (End.Y - Start.Y) / (End.X - Start.X);

				Segment segment = new Segment(slope, End.Y - (slope * End.X));
				PointF[] allPoints = new PointF[]{bounds.Location, new PointF(bounds.X + bounds.Width, bounds.Y), new PointF(bounds.X + bounds.Width, bounds.Y + bounds.Height), new PointF(bounds.X, bounds.Y + bounds.Height)};
				
				ArrayList intersectList = new ArrayList();
				foreach(PointF pt in allPoints)
				{
					float newSlope = -1.0f/slope;
					Segment perpenSeg = new Segment(newSlope, pt.Y - (newSlope * pt.X));
					float commonXx = (perpenSeg.YAtZero - segment.YAtZero)/(slope - newSlope);
					float commonXy = (commonXx * slope) + segment.YAtZero;

					PointF commonPt = new PointF(commonXx, commonXy);
					PointF truncatedPt = EngineUtils.RoundPoint(pt);
					commonPt = EngineUtils.RoundPoint(commonPt);
					// A projection is kept when it equals its rounded corner inside the bounds, or
					// when it falls outside the bounds. RectangleF.Contains excludes the right and
					// bottom edges, so in the example (0,0) is kept as matching, (10,10) is kept
					// as outside, and (5,5) is dropped.
					if (((commonPt == truncatedPt) && (bounds.Contains(commonPt))) || (!bounds.Contains(commonPt)))
						intersectList.Add(new Intersection(commonPt, segment));

				}
				Intersection commonStart = new Intersection(Start, segment);
				Intersection commonEnd = new Intersection(End, segment);

				intersectList.Add(commonStart);
				intersectList.Add(commonEnd);

				// Sorting by signed distance along the line makes the first and last entries the
				// extremes; in the example the order is (0,0), (2,2), (8,8), (10,10).
				intersectList.Sort();
				Intersection minPt = (Intersection)intersectList[0];
				Intersection maxPt = (Intersection)intersectList[intersectList.Count - 1];
				
				ptStart = minPt.Point;
				ptEnd = maxPt.Point;

				// Sorting loses the direction, so the ends are swapped back when Start lies
				// further along the line than End.
				if (commonStart.Projection > commonEnd.Projection)
					EngineUtils.Swap(ref ptStart, ref ptEnd);
			}
	
			return true;
		}
		
		public override Brush CreateBrush(VectorialShape shape, byte transparency, Mask mask, IGraphicsEx g)
		{
			PointF ptStart;
			PointF ptEnd;
			// The return value is ignored: when the points cannot be adjusted, the raw Start and
			// End are used.
			ComputeAdjustedStartAndEndPoints(shape, out ptStart,  out ptEnd);

			ColorBlend blend = CreateAdjustedColorBlend(shape, transparency, mask);

			LinearGradientBrush linearBrush;

			try 
			{
				// The constructor colors are the blend's first and last; InterpolationColors then
				// sets the full blend, and TileFlipXY mirrors the gradient beyond the two points.
				linearBrush = new LinearGradientBrush(ptStart, ptEnd, blend.Colors[0], blend.Colors[blend.Colors.Length-1]);
				linearBrush.InterpolationColors = blend;
				linearBrush.WrapMode = WrapMode.TileFlipXY;
			}
			catch (Exception ex)
			{
				// Wraps any failure while building the brush with the gradient's Id.
				throw new InvalidOperationException("Error during the creation of the linear brush. Id: " + Id, ex);
			}
			
			return linearBrush;
		}

		public override void Process(XmlReader xmlReader, GroupInfo groupInfo)
		{
			m_start = m_end = PointF.Empty;

			if (!xmlReader.MoveToFirstAttribute())
				return;

			do
			{
				string name = xmlReader.Name;
				string value = xmlReader.Value;
				switch(name)
				{
					case "x1":
						m_start.X = float.Parse(value, CultureInfo.InvariantCulture);
						// continue inside a do-while jumps to the MoveToNextAttribute test, so
						// these four attributes skip ProcessAttribute; a missing one stays 0.
						continue;
					case "y1":
						m_start.Y = float.Parse(value, CultureInfo.InvariantCulture);
						continue;
					case "x2":
						m_end.X = float.Parse(value, CultureInfo.InvariantCulture);
						continue;
					case "y2":
						m_end.Y = float.Parse(value, CultureInfo.InvariantCulture);
						continue;
				}

				ProcessAttribute(name, value, groupInfo);
			}while(xmlReader.MoveToNextAttribute());

			// Leaves the attribute list and moves to the element content so that ReadStopInfos can
			// read the stop children.
			xmlReader.Read();
			xmlReader.MoveToContent();
			ReadStopInfos(xmlReader, groupInfo);

			// The points are stored after the transform, so all later code works with transformed
			// coordinates.
			if (GetTransform() != null)
			{
				PointF[] points = new PointF[]{m_start, m_end};
				GetTransform().TransformPoints(points);
				m_start = points[0];
				m_end = points[1];
			}

			m_start = EngineUtils.RoundPoint(m_start);
			m_end = EngineUtils.RoundPoint(m_end);
		}

		class Intersection : IComparable
		{
			readonly PointF m_intersectionPt;
			readonly Segment m_segment;
			readonly float   m_projection;

			public Intersection(PointF intersectionPt, Segment segment)
			{
				m_intersectionPt = intersectionPt;
				m_segment = segment;
				// Signed distance from the line's y-intercept point (0, intercept); points left of
				// the y axis count as negative, so Projection orders points along the line by x.
				m_projection = EngineUtils.Distance(new PointF(0, m_segment.YAtZero), m_intersectionPt);
				if (m_intersectionPt.X < 0)
					m_projection *= -1;
			}

			#region IComparable Members

			public int CompareTo(object obj)
			{			
				Intersection intersection = obj as Intersection;
				// Assumes obj is an Intersection; any other type makes the as-cast null and the
				// call throws.
				return Projection.CompareTo(intersection.Projection);
			}

			#endregion

			public PointF Point
			{
				get
				{
					return m_intersectionPt;
				}
			}

			public float Projection
			{
				get
				{
					return m_projection;
				}
			}

			public override string ToString()
			{
				return string.Format("{0} - (Project: {1})", Point, Projection);
			}
		}

		#region Segment

		/// <summary>
		/// Both horizontal and vertical gradients are handled before any Segment is built, so the
		/// slope and its negative reciprocal are finite and nonzero.
		/// </summary>
		class Segment
		{
			readonly float m_slope;
			readonly float m_yAtZero;

			public Segment(float slope, float yAtZero)
			{
				m_slope = slope;
				m_yAtZero = yAtZero;
			}

			public override string ToString()
			{
				return string.Format("{0} * x + {1}", m_slope, m_yAtZero);
			}
			
			public float Slope
			{
				get
				{
					return m_slope;
				}
			}

			public float YAtZero
			{
				get
				{
					return m_yAtZero;
				}
			}
		}

		#endregion

		#region Members

		PointF m_start;
		PointF m_end;

		#endregion

		#region ProperyManager

		static class PropertyIndex
		{
			#region Constants

			public const int Start = 0;
			public const int End = 1;

			#endregion
		}

		#endregion

		#region IPropertyManagerContainer

		private static readonly string[] PropertyNames = new string[2]{"Start", "End"};

		PropertyManager Properties = new PropertyManager(PropertyNames, new int[2]{PropertyIndex.Start, PropertyIndex.End});

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return
				null;
		}

		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Saves this class's state at level and index, then the base class's at level+1 and
			// index 0; RestorePropertyManagers must read them in that same order.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			isAnyPropertySet = isAnyPropertySet | Properties.IsAnySet;
			isAnyPropertyDirty = isAnyPropertyDirty | Properties.IsAnyDirty;
		}

		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			Properties.MakeSetDirty();
		}

		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			Properties.Save(writer);
			SerializationExtenders.Write(writer, "Start", m_start);
			SerializationExtenders.Write(writer, "End", m_end);
		}

		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			Properties.Load(reader);

			// Start and End load independently; in reset mode (bit 0 clear), a point absent from
			// the stream falls back to PointF.Empty.
			bool resetMissing = ((int)reader.Style & 1) == 0;

			bool isRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Start))
			{
				PointF start = PointF.Empty;
				isRead = SerializationExtenders.Read(reader, "Start", ref start);
				if (isRead)
					m_start = start;
			}
			if (resetMissing && !isRead)
				m_start = PointF.Empty;

			isRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.End))
			{
				PointF end = PointF.Empty;
				isRead = SerializationExtenders.Read(reader, "End", ref end);
				if (isRead)
					m_end = end;
			}
			if (resetMissing && !isRead)
				m_end = PointF.Empty;
		}

		#endregion
	}
}
