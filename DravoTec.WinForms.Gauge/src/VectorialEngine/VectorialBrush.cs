/*
 * Holds the shared part of SVG gradient brushes: an id, an optional gradient transform and the
 * ordered stop colors. These are read from XML through ProcessAttribute and ReadStopInfos and
 * turned into a GDI+ ColorBlend. Subclasses define the gradient's start and end points, how those
 * points stretch to cover a shape, and how the brush is built. Id and Transform are tracked by a
 * PropertyManager, so Save and Load handle set values and fall back to defaults. A collection
 * finds brushes by id, and GdiCache keeps created brushes and pens by key and disposes them
 * together.
 */
using System;
using System.Xml;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Diagnostics;
using System.ComponentModel;
using System.Collections.Generic;
using System.Collections;
using System.Drawing.Imaging;
using System.IO;
using System.Reflection;
using SysaVo.WinForms.Internal;
#pragma warning disable 669
#pragma warning disable 1591
namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	[Obfuscation(Exclude=true)]
	abstract class VectorialBrush : IDisposable, IPersistable, IPropertyManagerContainer{
		/// <summary>
		/// The constants in PropertyIndex give each name's position, so both lists must change
		/// together.
		/// </summary>
		private static readonly string[] PropertyNames =
		{
			"Id",
			"Transform",
			"StopInfos"
		};

		static class PropertyIndex
		{
			public const int Id = 0;
			public const int Transform = 1;
			public const int StopInfos = 2;
		}

		Matrix m_transform;
		string m_id;
		StopInfoCollection m_stopInfos;

		/// <summary>
		/// Records property state for persistence; each setter stores the value that Properties.Set
		/// returns.
		/// </summary>
		PropertyManager Properties = new PropertyManager(PropertyNames,
		    new int[] { PropertyIndex.StopInfos });

		public VectorialBrush()
		{
			m_stopInfos = new StopInfoCollection();
		}

		#region IDisposable implementation

		public virtual void Dispose()
		{
			// The transform stays null when no gradientTransform was read, so it is checked before
			// disposing.
			if (m_transform != null)
				m_transform.Dispose();
		}

		#endregion

		public override string ToString()
		{
			return string.Format("{0} (ID: {1})", GetType().Name, m_id);
		}

		#region Public properties

		public string Id
		{
			get
			{
				return m_id;
			}
			set
			{
				m_id = Properties.Set(value, PropertyIndex.Id);
			}
		}

		internal Matrix Transform
		{
			get
			{
				return m_transform;
			}
			set
			{
				m_transform = Properties.Set(value, PropertyIndex.Transform);
			}
		}

		internal StopInfoCollection StopInfos
		{
			get
			{
				return m_stopInfos;
			}
			set
			{
				m_stopInfos = Properties.Set(value, PropertyIndex.StopInfos);
			}
		}

		#endregion

		#region Protected

		protected Matrix GetTransform()
		{
			return m_transform;
		}

		/// <summary>
		/// Returns a clone so a caller can change or dispose its matrix without touching the
		/// brush's own transform; it returns null when there is none.
		/// </summary>
		public Matrix GetTransformCopy()
		{
			if (m_transform != null)
				return m_transform.Clone();
			else
				return null;
		}

		public Brush CreateBrush(VectorialShape shape, IGraphicsEx g)
		{
			// The short form passes no extra transparency and no mask.
			return CreateBrush(shape, 0, null, g);
		}

		public abstract Brush CreateBrush(VectorialShape shape, byte transparency, Mask mask, IGraphicsEx g);

		#endregion

		#region ColorBlends

		/// <summary>
		/// Always return false in this class. Needs to be overriden for inverted gradient
		/// </summary>
		public virtual bool InvertColorBlend
		{
			get
			{
				return false;
			}
		}

		public ColorBlend CreateNonAdjustedColorBlend(VectorialShape shape)
		{
			return StopInfos.CreateColorBlend(shape, 0, null);
		}

		public ColorBlend CreateNonAdjustedColorBlend(VectorialShape shape, byte transparency, Mask mask)
		{
			return StopInfos.CreateColorBlend(shape, transparency, mask);
		}

		public ColorBlend CreateAdjustedColorBlend(VectorialShape shape)
		{
			return CreateAdjustedColorBlend(shape, 0, null);
		}

		/// <summary>
		/// Builds the stop colors for a shape. They are stretched to the adjusted end points when
		/// the subclass provides them, then reversed if InvertColorBlend is true; transparency and
		/// mask are passed on to the stop infos.
		/// </summary>
		public ColorBlend CreateAdjustedColorBlend(VectorialShape shape, byte transparency, Mask mask)
		{
			PointF originalStart = Start;
			PointF originalEnd = End;
			PointF adjustedStart;
			PointF adjustedEnd;
			ColorBlend originalColorBlend = CreateNonAdjustedColorBlend(shape, transparency, mask);
			ColorBlend colorBlend;
			if (ComputeAdjustedStartAndEndPoints(shape, out adjustedStart, out adjustedEnd))
			{
				// There are two slots more than the stops. Index 0 and the last index are padding
				// stops at 0 and 1 that repeat the first and last colors, so the stretch beyond
				// the original ends keeps the edge colors.
				colorBlend = new ColorBlend(originalColorBlend.Colors.Length + 2);
				for (int i = 0; i < originalColorBlend.Colors.Length; i++)
				{
					colorBlend.Colors[i + 1] = originalColorBlend.Colors[i];
					// Maps a position from the original line onto the adjusted one using
					// distances. With an original length of 100, the adjusted start 20 from the
					// original start and an adjusted length of 140, a stop at 0.5 lands at (20 +
					// 50) / 140 = 0.5, and a stop at 0 lands at 20 / 140, about 0.14.
					colorBlend.Positions[i + 1] =
						(EngineUtils.Distance(originalStart, adjustedStart) +
						originalColorBlend.Positions[i] * EngineUtils.Distance(originalStart, originalEnd)) /
						EngineUtils.Distance(adjustedStart, adjustedEnd);
				}
				colorBlend.Colors[0] = colorBlend.Colors[1];
				colorBlend.Positions[0] = 0;
				colorBlend.Colors[colorBlend.Colors.Length - 1] = originalColorBlend.Colors[originalColorBlend.Colors.Length - 1];
				colorBlend.Positions[colorBlend.Positions.Length - 1] = 1;
			}
			else
			{
				// Without adjusted points, the stop infos' blend is used as is.
				colorBlend = originalColorBlend;
			}

			if (InvertColorBlend)
			{
				// Copies are needed because the loop writes back into the same arrays it reads
				// from.
				Color[] orgColors = (Color[])colorBlend.Colors.Clone();
				float[] orgPositions = (float[])colorBlend.Positions.Clone();
				for (int i = 0; i < colorBlend.Colors.Length; i++)
				{
					int invertIndex = (colorBlend.Colors.Length - 1) - i;
					// Reverses the order and mirrors the positions, so they stay ascending.
					// Positions 0, 0.3, 1 become 0, 0.7, 1, with the colors in reverse order.
					colorBlend.Positions[invertIndex] = 1 - orgPositions[i];
					colorBlend.Colors[invertIndex] = orgColors[i];
				}
			}
			
			return colorBlend;
		}
		#endregion

		public abstract PointF Start
		{
			get;
		}

		public abstract PointF End
		{
			get;
		}

		/// <summary>
		/// When this returns true, the blend is stretched onto the returned points; when it returns
		/// false, the blend is left unadjusted.
		/// </summary>
		public abstract bool ComputeAdjustedStartAndEndPoints(VectorialShape shape, out PointF ptStart, out PointF ptEnd);

		/// <summary>
		/// Handles the attributes shared by all gradients, and other names are ignored here.
		/// gradientTransform is parsed into a matrix by EngineUtils.ReadMatrix.
		/// </summary>
		protected void ProcessAttribute(string name, string value, GroupInfo groupInfo)
		{
			switch (name)
			{
				case "id":
					Id = value;
					break;
				case "gradientTransform":
					Transform = EngineUtils.ReadMatrix(value);
					break;
			}
			
		}

		public abstract void Process(XmlReader xmlReader, GroupInfo groupInfo);

		/// <summary>
		/// Replaces the stop list with the stop elements found at the reader's starting depth, and
		/// other elements at that depth are skipped along with their content. The loop ends when
		/// the reader reaches a node at a different depth, and the final Read moves past that node.
		/// </summary>
		protected void ReadStopInfos(XmlReader xmlReader, GroupInfo groupInfo)
		{
			int xmlDepth = xmlReader.Depth;
			m_stopInfos.Clear();
			do
			{
				 if(xmlReader.Name == "stop")
				 {
					 StopInfo stopInfo = new StopInfo(xmlReader, groupInfo);
					 m_stopInfos.Add(stopInfo);
				 }
				 else
				 {
					 xmlReader.Skip();
					 // MoveToContent skips whitespace and comments, so the next check sees an
					 // element or an end tag.
					 xmlReader.MoveToContent();
				 }
			}
			while(xmlReader.Depth == xmlDepth);
			xmlReader.Read();
		}

		PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[Obfuscation(Exclude = true)]
		bool ShouldSerializeId()
		{
			// Follows the component model's ShouldSerialize and Reset naming, so Id counts as
			// serializable only once it has been set.
			return Properties.IsSet(PropertyIndex.Id);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetId()
		{
			// Resets Id through the property manager, passing null as its default.
			m_id = Properties.Reset(PropertyIndex.Id, default(string));
		}

		[Obfuscation(Exclude = true)]
		bool ShouldSerializeTransform()
		{
			return Properties.IsSet(PropertyIndex.Transform);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetTransform()
		{
			m_transform = Properties.Reset(PropertyIndex.Transform, default(Matrix));
		}

		#region IPropertyManagerContainer Members

		/// <summary>
		/// Saves this brush's property state into the shared writer and reports whether any
		/// property is set or dirty.
		/// </summary>
		protected virtual void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);

			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;

		}

		/// <summary>
		/// The explicit interface members forward to protected virtual methods, which subclasses
		/// can override.
		/// </summary>
		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		protected virtual void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		protected virtual void ResetDirty()
		{
			Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		protected virtual void MakeSetDirty()
		{
			Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}

		#endregion

		#region IPersistable Members

		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}

		protected virtual void Save(IPersistWriter writer)
		{
			// StopInfos is written on every save, while Id and Transform are written only when the
			// property manager says they should be.
			Properties.Save(writer);
			PersistableStyle ps = writer.Style;

			if (Properties.ShouldSerialize(writer, PropertyIndex.Id))
			{
				writer.Write("Id", m_id);
			}

			if (Properties.ShouldSerialize(writer, PropertyIndex.Transform))
			{
				GaugesSerializationExtenders.Write(writer, "Transform", m_transform);
			}

			writer.WriteCollection("StopInfos", m_stopInfos, typeof(StopInfoCollection), null);
		}

		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}

		protected virtual void Load(IPersistReader reader)
		{
			Properties.Load(reader);
			PersistableStyle ps = reader.Style;

			// Unless the reader's style includes NoDefaults, any property that was not read is
			// reset to its default.
			bool useDefaultProperties = (ps & PersistableStyle.NoDefaults) == 0;
			bool read = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.Id))
			{
				string new_id = null;

				read = reader.Read("Id", ref new_id);

				if (read)
				{
					m_id = Properties.Set(new_id, PropertyIndex.Id);
				}
			}

			if (useDefaultProperties && !read)
			{
				ResetId();
			}

			// read is cleared before each property, so one property's result cannot trigger or
			// skip another's reset.
			read = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.Transform))
			{
				Matrix new_transform = null;

				read = GaugesSerializationExtenders.Read(reader, "Transform", ref new_transform);

				if (read)
				{
					m_transform = Properties.Set(new_transform, PropertyIndex.Transform);
				}
			}

			if (useDefaultProperties && !read)
			{
				ResetTransform();
			}

			read = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.StopInfos))
			{
				StopInfoCollection new_stopInfos = (StopInfoCollection)
					reader.ReadCollection("StopInfos", m_stopInfos, typeof(StopInfoCollection), null, out read);

				if (read)
				{
					m_stopInfos = new_stopInfos;
				}
			}

			// A missing StopInfos entry leaves an empty collection.
			if (useDefaultProperties && !read)
			{
				m_stopInfos = new StopInfoCollection();
			}
		}

		#endregion
	}

	/// <summary>
	/// Finds brushes by id with a linear search. The first match wins, and an unknown id returns
	/// null. Disposing the collection disposes each brush but leaves it in the list.
	/// </summary>
	class VectorialBrushCollection : CollectionBase, IDisposable
	{
		public VectorialBrush this[string name]
		{
			get
			{
				foreach (VectorialBrush brush in this)
					if (brush.Id == name)
						return brush;
				return null;
			}
		}

		#region IDisposable implementation

		public void Dispose()
		{
			foreach(VectorialBrush brush in this)
				brush.Dispose();
		}

		#endregion

		public void Add(VectorialBrush brush)
		{
			List.Add(brush);
		}
	}

	/// <summary>
	/// Keeps GDI+ brushes and pens under caller-chosen keys in two separate tables and owns them.
	/// Dispose disposes every cached object and then empties both tables.
	/// </summary>
	abstract class GdiCache : IDisposable
	{
		private Hashtable m_brushHash;
		private Hashtable m_penHash;
		Type m_keyType;
		protected GdiCache(Type keyType)
		{
			m_keyType = keyType;
			m_brushHash = new Hashtable();
			m_penHash = new Hashtable();
		}

		#region IDisposable implementation

		public void Dispose()
		{
			foreach (DictionaryEntry de in m_brushHash)
			{
				Brush brush = (Brush)de.Value;
				brush.Dispose();
			}
			foreach (DictionaryEntry de in m_penHash)
			{
				Pen pen = (Pen)de.Value;
				pen.Dispose();
			}
			m_brushHash.Clear();
			m_penHash.Clear();
		}

		#endregion

		public Brush GetCachedBrush(object key)
		{
			// Hashtable's indexer returns null for a missing key, so an uncached key yields null.
			return (Brush) m_brushHash[key];
		}

		public void SetCachedBrush(object key, Brush brush)
		{
			// Stores the brush under the key, replacing any entry already there, and Dispose later
			// disposes it.
			m_brushHash[key] = brush;
		}

		public Pen GetCachedPen(object key)
		{
			return (Pen) m_penHash[key];
		}

		/// <summary>
		/// Creates the pen itself and stores it, so the returned pen stays owned by the cache.
		/// </summary>
		public Pen AddCachedPen(object key, Color color, float thickness)
		{
			Pen pen = new Pen(color, thickness);
			m_penHash[key] = pen;
			return pen;
		}
		

	}
}
