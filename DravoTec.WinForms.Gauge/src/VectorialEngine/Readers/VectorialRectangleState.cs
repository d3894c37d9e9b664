/*
 * Holds a rectangle and optional corner radii and builds a square-cornered or rounded GraphicsPath
 * from them. Rect and RoundSize each have a slot in a two-slot PropertyManager. In Save and Load,
 * the manager decides which of the two values is written or read by name. Each slot also has a
 * ShouldSerialize check and a Reset to a zero value. The nested save and restore handle this
 * class's manager at the given level before the base's at level+1, index 0.
 */
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Security.Permissions;
using System.Reflection;
using System.IO;
using System.Xml.Serialization;

using SysaVo.WinForms.Internal;


namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	[Obfuscation(Exclude=true)]
	internal sealed class VectorialRectangleState: VectorialShapeState,
		IPropertyManagerContainer
	{
		#region fields
		private RectangleF m_rect;
		private SizeF m_roundSize;	
		
		PropertyManager Properties = new PropertyManager(PropertyNames);
		#endregion fields
		#region constructors
		public VectorialRectangleState()
		{
			// An empty RoundSize makes CreatePath draw square corners until a radius is assigned.
			m_roundSize = SizeF.Empty;
		}
		#endregion constructors
		#region properties
		public RectangleF Rect
		{
			get
			{
				return m_rect;
			}

			set
			{
				m_rect = Properties.Set<RectangleF>(value, PropertyIndex.Rect);
			}
		}

		internal SizeF RoundSize
		{
			get
			{
				return m_roundSize;
			}
			set
			{
				m_roundSize = Properties.Set<SizeF>(value, PropertyIndex.RoundSize);
			}
		}
		#endregion properties


		#region public methods
		#region State Overrides
		/// <summary>
		/// An empty RoundSize gives a plain rectangle. Otherwise each corner is a quarter arc whose
		/// ellipse is twice RoundSize, and the arcs are joined by straight edges clockwise from the
		/// top-left corner.
		/// </summary>
		public override GraphicsPath CreatePath()
		{
			GraphicsPath gp = new GraphicsPath();
			// SizeF.IsEmpty is true only when both axes are 0, so a size like (10,0) takes the
			// rounded branch.
			if (m_roundSize.IsEmpty)
			{
				gp.AddRectangle(m_rect);
			}
			else
			{
				//create an inner rectangle and an outter (the one held in the structure)
				RectangleF inner = m_rect;
				// The inner rectangle marks where the straight edges begin and end. For example,
				// rect (0,0,100,50) with RoundSize (10,5) gives an inner rect (10,5,80,40), a top
				// edge from x=10 to x=90, and 20×10 corner ellipses.
				inner.Inflate(-m_roundSize.Width, -m_roundSize.Height);
				// The corner ellipse starts at the top-left of the outer rectangle. In the
				// example, it is (0,0,20,10).
				RectangleF ellipse = new RectangleF(m_rect.Location,
					new SizeF(m_roundSize.Width * 2, m_roundSize.Height * 2));
				//drawing
				gp.AddArc(ellipse, 180, 90);
				gp.AddLine(inner.X, m_rect.Y, inner.Right, m_rect.Y);
				// The ellipse moves to the top-right corner. In the example above, its X becomes
				// 100-20=80.
				ellipse.X = m_rect.Right - (ellipse.Width);
				gp.AddArc(ellipse, 270, 90);
				// The right edge runs between the ends of the top-right and bottom-right arcs. In
				// the example, it goes from y=5 to y=45.
				gp.AddLine(m_rect.Right, inner.Y, m_rect.Right, inner.Bottom);
				// The ellipse moves down to the bottom-right corner. In the example, its Y becomes
				// 50-10=40.
				ellipse.Y = m_rect.Bottom - ellipse.Height;
				gp.AddArc(ellipse, 0, 90);
				// The bottom edge runs right to left, from x=90 to x=10 in the example, to keep
				// the clockwise order.
				gp.AddLine(inner.Right, m_rect.Bottom, inner.X, m_rect.Bottom);
				// Only X changes here, so the ellipse keeps the bottom Y and sits at the
				// bottom-left corner.
				ellipse.X = m_rect.X;
				gp.AddArc(ellipse, 90, 90);
				// CloseFigure adds the left edge, from the end of the last arc back to the start
				// of the first. In the example, it runs from (0,45) to (0,5).
				gp.CloseFigure();
			}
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
			isAnyPropertySet |= Properties.IsAnySet;
			// Or-ing with the base's results makes either level being set or dirty report true.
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
			// A value is written only when ShouldSerialize allows it for this writer.
			if (Properties.ShouldSerialize(writer, PropertyIndex.Rect))
				writer.Write("Rect", m_rect);
			if (Properties.ShouldSerialize(writer, PropertyIndex.RoundSize))
				writer.Write("RoundSize", m_roundSize);
		}
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);
			PersistableStyle psFlags = reader.Style;
			// When the Default bit is clear, a value the reader does not supply is reset rather
			// than kept.
			bool resetAll = (psFlags & PersistableStyle.Default) == 0;
			{
				bool wasSet = false;
				if (Properties.ShouldSerialize(reader, PropertyIndex.Rect))
				{
					RectangleF val = new RectangleF();
					wasSet = reader.Read("Rect", ref val);
					if (wasSet)
						m_rect = Properties.Set<RectangleF>(val, PropertyIndex.Rect);
				}
				// ResetRect goes through Properties.Reset, so the slot is cleared as well as the
				// field.
				if (resetAll && !wasSet)
					ResetRect();
			}
			{
				bool wasSet = false;
				if (Properties.ShouldSerialize(reader, PropertyIndex.RoundSize))
				{
					SizeF val = new SizeF();
					wasSet = reader.Read("RoundSize", ref val);
					if (wasSet)
						m_roundSize = Properties.Set<SizeF>(val, PropertyIndex.RoundSize);
				}
				if (resetAll && !wasSet)
					ResetRoundSize();
			}
		}
		/// <summary>
		/// The ShouldSerializeX and ResetX pairs follow the naming pattern the .NET component model
		/// finds by reflection.
		/// </summary>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeRect() { return Properties.IsSet(PropertyIndex.Rect); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetRect() { m_rect = Properties.Reset<RectangleF>(PropertyIndex.Rect, new RectangleF()); }
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeRoundSize() { return Properties.IsSet(PropertyIndex.RoundSize); }
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetRoundSize() { m_roundSize = Properties.Reset<SizeF>(PropertyIndex.RoundSize, new SizeF()); }
		private static readonly string[] PropertyNames=new string[]
{
"Rect", 
"RoundSize", 
};
		/// <summary>
		/// Each constant is the position of its name in PropertyNames, so the two lists must stay
		/// aligned.
		/// </summary>
		private static class PropertyIndex
		{
			public const int Rect = 0;
			public const int RoundSize = 1;
		}
	}
}
