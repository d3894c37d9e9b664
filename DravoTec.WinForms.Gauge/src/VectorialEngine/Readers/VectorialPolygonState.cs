/*
 * Holds a polygon's point array and turns it into a GraphicsPath. Points is tracked in a one-slot
 * PropertyManager, whose set and dirty flags take part in the nested save and restore of property
 * managers. Save and Load persist the array itself by name. In the nested save and restore, this
 * class's manager is handled at the given level before the base's at level+1, index 0, and both
 * directions keep that order.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Security.Permissions;
using System.Reflection;
using System.IO;

using SysaVo.WinForms.Internal;



namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	/// <summary>
	/// Shape state for a closed polygon.
	/// </summary>
	[Obfuscation(Exclude=true)]
	internal sealed class VectorialPolygonState: VectorialShapeState,
		IPropertyManagerContainer
	{
		#region fields
		private PointF[] m_points;
		PropertyManager Properties = new PropertyManager(PropertyNames, PropertyIndex.Points);
		#endregion fields
		#region constructors
		public VectorialPolygonState()
		{
		}
		#endregion constructors


		#region properties
		public PointF[] Points
		{
			get
			{
				return m_points;
			}

			set
			{
				// Properties.Set records the assignment in the Points slot, and the field keeps
				// the value Set returns.
				m_points = Properties.Set<PointF[]>(value, PropertyIndex.Points);
			}
		}
		#endregion properties
		#region public methods
		#region State Overrides
		public override GraphicsPath CreatePath()
		{
			GraphicsPath gp = new GraphicsPath();
			// The path needs Points to be set. A Load with the Default flag clear and no stored
			// points leaves the array null.
			gp.AddPolygon(m_points);
			return gp;
		}
		#endregion State Overrides
		#endregion public methods
		PropertyManager.ContainerCollection GetPropertyManagerContainers() { return null; }
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
			bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level+1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			// Or-ing with the base's results makes the flags true if either this class or the base
			// has a property set or dirty.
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
			PersistableStyle psFlags = writer.Style;
			// Points are always written, without the ShouldSerialize check that the other states
			// use.
			writer.Write("Points", m_points);
		}
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);
			PersistableStyle psFlags = reader.Style;
			// resetAll is true only when the Default bit of the reader's style is clear.
			bool resetAll = (psFlags & PersistableStyle.Default) == 0;
			{
				bool wasSet = false;
				if (Properties.ShouldSerialize(reader, PropertyIndex.Points))
				{
					PointF[] val = null;
					// The value read is stored straight into the field, without going through
					// Properties.Set as the setter does.
					wasSet = reader.Read("Points", ref val);
					if (wasSet)
						m_points = val;
				}
				// With resetAll true and nothing read, any earlier array is dropped rather than
				// kept.
				if (resetAll && !wasSet)
					m_points = null;
			}
		}
		private static readonly string[] PropertyNames=new string[]
{
"Points", 
};
		/// <summary>
		/// Each constant is the position of its name in PropertyNames, so the two must stay in the
		/// same order.
		/// </summary>
		private static class PropertyIndex
		{
			public const int Points = 0;
		}
	}
}
