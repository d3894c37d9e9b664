/*
 * Parses the path data of an SVG path element into a GDI+ GraphicsPath and keeps that path as
 * serializable shape state. VectorialPathReader clears its single VectorialPathState on each
 * ProcessSvg call, then walks the element's attributes. The d attribute goes through a small
 * command parser that appends lines, cubic Béziers and figure breaks to the state's path. Every
 * other attribute goes to the shared shape-attribute handling. VectorialPathState hands out clones
 * of the path under a lock and persists it through the property-manager save, restore,
 * dirty-tracking and load hooks.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml;
using System.Reflection;
using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	#region VectorialPathReader, VectorialPathState

	internal class VectorialPathReader : VectorialShapeReader
	{
		public VectorialPathReader()
		{
			m_state = new VectorialPathState();
		}

		public override void ProcessSvg(XmlReader xmlReader, GroupInfo groupInfo)
		{
			// The reader reuses one state object, so the path from the previous element must be
			// cleared before new segments are added.
			m_state.Path.Reset();
			m_state.SetId(groupInfo.Id);

			if (!xmlReader.MoveToFirstAttribute())
				return;

			do 
			{
				string name = xmlReader.Name;
				switch(name)
				{
					case "d":
						ProcessPath(xmlReader.Value);
						break;
					default:
						ProcessSvgAttribute(xmlReader.Name, xmlReader.Value, groupInfo);
						break;
				}			
			}while(xmlReader.MoveToNextAttribute());
		}

		private void ProcessPath(string xmlPath)
		{
			// previousPoint is the current pen position; point2 keeps the second control point of
			// the latest C or S so that a following S can reflect it.
			bool isFirstFigure = true;
			PointF previousPoint = new PointF();
			PointF point1, point2, point3;
			point1 = point2 = point3 = new PointF();

			
			// normal case when encoutering a command
			int index = 0;
			int length = xmlPath.Length;
			while(index < length)
			{
				char ch = xmlPath[index];
			
				switch(ch)
				{
					// New figure tag
					case 'm':
					case 'M':
						// The first move uses the path's initial figure; later moves start a new
						// figure so their segments are not joined to the previous one.
						if (!isFirstFigure)	m_state.Path.StartFigure();
						
						index++;
						// ReadPoint gets the command letter and the current point to resolve the
						// coordinates, and advances index past what it reads.
						previousPoint = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);
						isFirstFigure = false;
						break;
				
					// Bezier 
					case 'c': 
					case 'C':
						index++;
						point1 = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);
						point2 = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);
						point3 = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);

						m_state.Path.AddBezier(previousPoint, point1, point2, point3);
						previousPoint = point3;
						break;

					case 's': 
					case 'S':
					{
						index++;
						// Smooth curve: the first control point mirrors the previous second
						// control point around the current point. Example: previous point (10,10)
						// and point2 (8,6) give a delta of (-2,-4) and point1 (12,14).
						float deltaX = point2.X-previousPoint.X;
						float deltaY = point2.Y-previousPoint.Y;
						point1 = new PointF(previousPoint.X - deltaX, previousPoint.Y - deltaY);
						point2 = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);
						point3 = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);
							
						m_state.Path.AddBezier(previousPoint, point1, point2, point3);
						previousPoint = point3;
						break;
					}
						// LineTo
					case 'l':
					case 'L':
						index++;
						point3 = EngineUtils.ReadPoint(xmlPath, ref index, ch, previousPoint);
						m_state.Path.AddLine(previousPoint, point3);
						previousPoint = point3;
						break;

					case 'H': 
					case 'h':
						index++;
						point3.Y = previousPoint.Y;
						// Only one coordinate is read; lowercase adds it to the current X, so h 5
						// from (10,10) ends at (15,10).
						point3.X = EngineUtils.ReadNumber(xmlPath, ref index);
						if (ch == 'h')
							point3.X += previousPoint.X;

						m_state.Path.AddLine(previousPoint, point3);
						previousPoint = point3;
						break;
					case 'V':
					case 'v':
						index++;
						point3.X = previousPoint.X;
						point3.Y = EngineUtils.ReadNumber(xmlPath, ref index);
						if (ch == 'v')
							point3.Y += previousPoint.Y;

						m_state.Path.AddLine(previousPoint, point3);
						previousPoint = point3;
						break;
						// Close Figure
					case 'z':
					case 'Z':
						index++;
						m_state.Path.CloseFigure();
						// Skips spaces after the close; other whitespace is handled by the
						// whitespace case of the main loop.
						for ( ; index < length; index++)
						{
							if (xmlPath[index] != ' ') break;
						}

						break;
					case ' ':
					case '\n':
					case '\r':
					case '\t':
						index++;
						break;
					default:
						// Any character that is neither a listed command nor whitespace throws, so
						// the reads after a command must leave index on the next command or on
						// whitespace.
						throw new NotSupportedException(string.Format("Invalid Path Marker [{0}] [{1}]", ch, (int)ch));
				}
			}
		}

		protected override VectorialShapeState State
		{
			get
			{
				return m_state;
			}
		}

		#region Members

		readonly VectorialPathState m_state;
		#endregion
	}

	[Obfuscation(Exclude=true)]
	internal sealed class VectorialPathState : VectorialShapeState, IPropertyManagerContainer
	{
		#region PropertyIndex

		static class PropertyIndex
		{
			#region Constants

			public const int Path = 0;

			#endregion
		}

		#endregion

		#region Constructors
		
		public VectorialPathState()
		{
			m_path = new GraphicsPath();
		}
		#endregion

		#region Properties

		public GraphicsPath Path
		{
			get
			{
				return m_path;
			}
		}

		#endregion

		#region Public Methods

		public override GraphicsPath CreatePath()
		{
			// The lock object is static, so clone calls are serialized across all path states;
			// each caller gets its own clone to use and dispose.
			lock(s_lock)
			{
				// Operations with GraphicsPath are not thread safe
				// a GraphicsPath cannot be shared between to threads because it internally encapsulate a non managed resource.
				return (GraphicsPath)m_path.Clone();
			}
		}
		#endregion

		#region Object Overrides

		public override void Dispose()
		{
			base.Dispose ();
			// m_path can be null after a Load in reset mode that found no path in the stream.
			if (m_path != null)
				m_path.Dispose();
		}
		#endregion

		#region Members
		GraphicsPath m_path;
		static object s_lock = new object();
		#endregion

		#region IPropertyManagerContainer

		private static readonly string[] PropertyNames = new string[1]{"Path"};

		PropertyManager Properties = new PropertyManager(PropertyNames, new int[1]{PropertyIndex.Path});

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return
				null;
		}

		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Saves this class's property state at the given level and index, then the base
			// class's at level+1 and index 0; RestorePropertyManagers reads in the same order, so
			// the two must stay in step.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			// A property counts as set or dirty if either this class or the base class reports
			// one.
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
			GaugesSerializationExtenders.Write(writer, "Path", m_path);
		}

		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			Properties.Load(reader);

			// When bit 0 of the reader style is clear, properties missing from the stream are
			// reset rather than kept.
			bool resetMissing = ((int)reader.Style & 1) == 0;

			bool isRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Path))
			{
				GraphicsPath path = null;
				isRead = GaugesSerializationExtenders.Read(reader, "Path", ref path);
				if (isRead)
					m_path = path;
			}
			// In reset mode, a path that was not read leaves m_path null.
			if (resetMissing && !isRead)
				m_path = null;
		}

		#endregion
	}
	#endregion
}
