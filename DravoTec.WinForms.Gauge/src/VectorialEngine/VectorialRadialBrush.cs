/*
 * Represents an SVG radial gradient fill. Process reads cx, cy, r, fx and fy from the gradient
 * element, records them in a PropertyManager and then reads the stop children. CreateBrush turns
 * the center and the stops into a GDI+ PathGradientBrush over a circle sized from the shape being
 * filled. The PropertyManager is indexed by PropertyIndex in the order of PropertyNames and tracks
 * which values are set or dirty. The Save/Load and Resolve/Restore overrides handle the base first
 * and then these three values, keeping base and derived state in a fixed order.
 */
using System.Diagnostics;
using System.ComponentModel;
using System.Xml;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Security.Permissions;
using System.Reflection;
using System.IO;
using System.Globalization;

using SysaVo.WinForms.Internal;



namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	[Obfuscation(Exclude=true)]
	internal sealed class VectorialRadialBrush: VectorialBrush,
		IPropertyManagerContainer
	{
		#region fields
		private PointF m_center;
		private PointF m_focus;
		private float m_radius;
		/// <summary>
		/// The slots follow PropertyNames, so the PropertyIndex constants must keep the same order
		/// as the name array: Center 0, Focus 1, Radius 2.
		/// </summary>
		PropertyManager Properties = new PropertyManager(PropertyNames);
		#endregion fields
		#region object overrides
		#endregion object overrides
		#region public properties
		#endregion public properties
		#region public methods
		public PointF Center
		{
			get
			{
				return m_center;
			}
		}

		public PointF Focus
		{
			get { return m_focus; }
		}

		public float Radius
		{
			get { return m_radius; }
		}
		public override Brush CreateBrush(VectorialShape shape, byte transparency, Mask mask, IGraphicsEx g)
		{
			// The circle's radius comes from EngineUtils.FindFarCorner applied to the center and
			// the shape's bounds, not from m_radius, so each shape gets its own size.
			float radius = GetNewRadius(shape);
			GraphicsPath gp = new GraphicsPath();
			// The ellipse fills the square around the center: center (50,50) and radius 30 give
			// the rectangle (20,20,60,60).
			gp.AddEllipse(m_center.X-radius,m_center.Y-radius,radius*2.0F,radius*2.0F);
			PointF[] points = new PointF[] {m_center};

			// The center point is transformed together with the path. Otherwise CenterPoint would
			// stay at the untransformed location while the circle moved.
			if (GetTransform() != null)
			{
				gp.Transform(GetTransform());
				GetTransform().TransformPoints(points);
			}
			PathGradientBrush pgb = new PathGradientBrush(gp);


			// PathGradientBrush reads blend position 0 at the path boundary and position 1 at the
			// center point.
			pgb.InterpolationColors = CreateAdjustedColorBlend(shape);
			pgb.CenterPoint = points[0];
			pgb.WrapMode = WrapMode.Clamp;

			return pgb;
		}

		public override bool ComputeAdjustedStartAndEndPoints(VectorialShape shape, out PointF ptStart, out PointF ptEnd)
		{
			ptStart = m_center;
			// The end point lies straight below the center at the computed radius: center (10,10)
			// with radius 25 gives (10,35). The method returns true in every case.
			ptEnd = new PointF(m_center.X, m_center.Y + GetNewRadius(shape));

			return true;
		}

		public override PointF Start
		{
			get
			{
				return m_center;
			}
		}

		public override PointF End
		{
			get
			{
				// Unlike ComputeAdjustedStartAndEndPoints, End uses the stored m_radius, so it
				// follows the r attribute rather than the shape: center (10,10) and r 5 give
				// (10,15).
				return new PointF(m_center.X, m_center.Y + m_radius);
			}
		}

		public override bool InvertColorBlend
		{
			get { return true; }
		}
		public float GetNewRadius(VectorialShape shape)
		{
			return EngineUtils.FindFarCorner(m_center, shape.Bounds);
		}
		public override void Process(XmlReader xmlReader, GroupInfo groupInfo)
		{
			//set default values
			m_center = new PointF(0, 0);
			m_radius = 0;
			m_focus = new PointF(0, 0);


			// If the element has no attributes, the method returns here with zero values, and
			// neither the PropertyManager nor the stop children are touched.
			if (!xmlReader.MoveToFirstAttribute())
				return;
			do
			{
				string name = xmlReader.Name;
				string val = xmlReader.Value;
				switch (name)
				{
					case "cx":
						// Parsing with the invariant culture reads "12.5" the same under any
						// locale. A malformed number throws FormatException.
						m_center.X = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "cy":
						m_center.Y = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "r":
						m_radius = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "fx":
						m_focus.X = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					case "fy":
						m_focus.Y = float.Parse(val, CultureInfo.InvariantCulture);
						break;
					default:
						ProcessAttribute(name, val, groupInfo);
						break;
				}
			}
			//loop through the attributes
			while (xmlReader.MoveToNextAttribute());
			// Recording the parsed values makes IsSet true for each one, which is what the
			// ShouldSerializeX methods report.
			Properties.Set(m_center, PropertyIndex.Center);
			Properties.Set(m_focus, PropertyIndex.Focus);
			Properties.Set(m_radius, PropertyIndex.Radius);
			// The attribute loop leaves the reader on an attribute. Read moves past the start tag,
			// and MoveToContent skips whitespace and comments, so ReadStopInfos begins at the
			// first child content.
			xmlReader.Read();
			xmlReader.MoveToContent();
			ReadStopInfos(xmlReader, groupInfo);
		}
		#endregion public methods
		#region internal methods
		PropertyManager.ContainerCollection GetPropertyManagerContainers() { return null; }
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
			bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This brush's state is written at the given level and index, and then the base
			// recurses at level+1 with index 0. RestorePropertyManagers reads in the same pattern,
			// so the two methods must change together.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level+1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			// The base's out flags are combined with this manager's, so the result is true if
			// either level is set or dirty.
			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index,
			bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level+1, 0, reverseOperations);
		}
		protected override void ResetDirty()
		{
			// Both the base and this manager are reset, so a later dirty check covers the whole
			// brush.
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
			// Base data is written first because Load reads it first. The three values follow and
			// are written only when ShouldSerialize allows, so Load may find none of them.
			base.Save(writer);

			Properties.Save(writer);
			PersistableStyle psFlags = writer.Style;
			if (Properties.ShouldSerialize(writer, PropertyIndex.Center))
				writer.Write("Center", m_center);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Focus))
				writer.Write("Focus", m_focus);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Radius))
				writer.Write("Radius", m_radius);
		}
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);
			PersistableStyle psFlags = reader.Style;
			// resetAll is true when the reader style lacks the Default flag. In that case every
			// value not read is reset: a stream holding only Radius leaves Center and Focus at
			// (0,0).
			bool resetAll = (psFlags & PersistableStyle.Default) == 0;
			{
				bool wasSet = false;
				if (Properties.ShouldSerialize(reader, PropertyIndex.Center))
				{
					PointF val = new PointF();
					wasSet = reader.Read("Center", ref val);
					if (wasSet)
						m_center = Properties.Set<PointF>(val, PropertyIndex.Center);
				}
				if (resetAll && !wasSet)
					ResetCenter();
			}
			{
				bool wasSet = false;
				if (Properties.ShouldSerialize(reader, PropertyIndex.Focus))
				{
					PointF val = new PointF();
					wasSet = reader.Read("Focus", ref val);
					if (wasSet)
						m_focus = Properties.Set<PointF>(val, PropertyIndex.Focus);
				}
				if (resetAll && !wasSet)
					ResetFocus();
			}
			{
				bool wasSet = false;
				if (Properties.ShouldSerialize(reader, PropertyIndex.Radius))
				{
					float val = 0.0F;
					wasSet = reader.Read("Radius", ref val);
					if (wasSet)
						m_radius = Properties.Set<float>(val, PropertyIndex.Radius);
				}
				if (resetAll && !wasSet)
					ResetRadius();
			}
		}
		/// <summary>
		/// These methods are named after Center, Focus and Radius following the
		/// ShouldSerialize/Reset naming pattern that System.ComponentModel resolves by reflection.
		/// </summary>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeCenter() { return Properties.IsSet(PropertyIndex.Center); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetCenter() { m_center = Properties.Reset<PointF>(PropertyIndex.Center, new PointF()); }
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeFocus() { return Properties.IsSet(PropertyIndex.Focus); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFocus() { m_focus = Properties.Reset<PointF>(PropertyIndex.Focus, new PointF()); }
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeRadius() { return Properties.IsSet(PropertyIndex.Radius); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetRadius() { m_radius = Properties.Reset<float>(PropertyIndex.Radius, 0.0F); }
		private static readonly string[] PropertyNames=new string[]
{
"Center", 
"Focus", 
"Radius", 
};
		private static class PropertyIndex
		{
			public const int Center = 0;
			public const int Focus = 1;
			public const int Radius = 2;
		}
		#endregion internal methods
	}
}
