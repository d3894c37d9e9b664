using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;

using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;

using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	partial class BaseGauge
	{
		#region IPersistable

		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}

		/// <summary>
		/// Writes the settings of this class. The state of every property manager of the gauge is first kept
		/// in <see cref="m_lastSavedPropertyManager"/>; the most derived gauge restores it when its own save is
		/// done and then calls <see cref="PostSerialize"/>.
		/// </summary>
		[CLSCompliant(false)]
		protected virtual void Save(IPersistWriter writer)
		{
			if (m_lastSavedPropertyManager != null)
			{
				m_lastSavedPropertyManager.Dispose();
			}
			m_lastSavedPropertyManager = new MemoryStream();
			bool isAnyPropertySet, isAnyPropertyDirty;
			// Through the interface, so a gauge that implements the container itself keeps its own state.
			((IPropertyManagerContainer)this).ResolveNestedProperties(new BinaryWriter(m_lastSavedPropertyManager), 0, 0, false,
				out isAnyPropertySet, out isAnyPropertyDirty);

			Properties.Save(writer);

			// The collections are always written, like the scales of a gauge.
			writer.WriteCollection("Titles", m_titles, null, null);
			writer.WriteCollection("Images", m_images, null, null);
			writer.WriteCollection("InnerGauges", m_innerGauges, null, null);

			if (Properties.ShouldSerialize(writer, PropertyIndex.Font))
			{
				writer.WriteObject("Font", m_font, typeof(GaugeFont));
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.Palette))
			{
				writer.WriteObject("Palette", m_palette, typeof(Palette));
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.Antialiasing))
			{
				writer.WriteEnum("Antialiasing", (ulong)(int)m_antialiasing, typeof(AntialiasingModes));
			}
		}

		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}

		/// <summary>
		/// Reads the settings of this class. While the load runs, inserted layer elements keep their stored
		/// layer indices; <see cref="PostSerialize"/> ends that.
		/// </summary>
		[CLSCompliant(false)]
		protected virtual void Load(IPersistReader reader)
		{
			m_loading = true;
			Layers.LayerElements.IsSerializing = true;

			Properties.Load(reader);

			// As for the scales of a gauge: without the Secondary bit a setting missing from the stream
			// returns to its default.
			bool reset = (reader.Style & PersistableStyle.Secondary) == PersistableStyle.Default;
			bool read = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.Titles))
			{
				TitleCollection titles = (TitleCollection)reader.ReadCollection("Titles", m_titles, null, null, out read);
				if (read)
				{
					m_titles = titles;
				}
			}

			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Images))
			{
				ImageCollection images = (ImageCollection)reader.ReadCollection("Images", m_images, null, null, out read);
				if (read)
				{
					m_images = images;
				}
			}

			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.InnerGauges))
			{
				InnerGaugeCollection innerGauges = (InnerGaugeCollection)reader.ReadCollection("InnerGauges", m_innerGauges, null, null, out read);
				if (read)
				{
					m_innerGauges = innerGauges;
				}
			}

			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Font))
			{
				GaugeFont font = (GaugeFont)reader.ReadObject("Font", m_font, typeof(GaugeFont), out read);
				if (read)
				{
					m_font = Properties.Set(font, PropertyIndex.Font);
				}
			}
			if (reset && !read)
			{
				m_font = Properties.Reset<GaugeFont>(PropertyIndex.Font, null);
			}

			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Palette))
			{
				object palette = reader.ReadObject("Palette", m_palette, typeof(Palette), out read);
				if (read)
				{
					m_palette = Properties.Set((Palette)palette, PropertyIndex.Palette);
				}
			}
			if (reset && !read)
			{
				m_palette = Properties.Reset(PropertyIndex.Palette, Palette.Default);
			}

			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Antialiasing))
			{
				AntialiasingModes antialiasing = (AntialiasingModes)(int)reader.ReadEnum("Antialiasing", typeof(AntialiasingModes), out read);
				if (read)
				{
					m_antialiasing = Properties.Set(antialiasing, PropertyIndex.Antialiasing);
				}
			}
			if (reset && !read)
			{
				m_antialiasing = Properties.Reset(PropertyIndex.Antialiasing, c_defaultAntialiasing);
			}
		}

		/// <summary>
		/// Ends a save or a load: layer indices are renumbered again on insertion, the kept property manager
		/// state is released, and after a load the gauge is redrawn.
		/// </summary>
		internal void PostSerialize()
		{
			Layers.LayerElements.IsSerializing = false;

			if (m_lastSavedPropertyManager != null)
			{
				m_lastSavedPropertyManager.Dispose();
				m_lastSavedPropertyManager = null;
			}

			if (m_loading)
			{
				m_loading = false;
				InvalidateTree();
			}
		}

		/// <summary>
		/// Brings loaded objects in line with the gauge: inner gauges linked to the main value take it again.
		/// </summary>
		internal void InitObjectsPostSerialization()
		{
			foreach (InnerBaseGauge innerGauge in m_innerGauges)
			{
				innerGauge.UpdateLinkedValue();
			}
			InvalidateTree();
		}

		#endregion

		#region IPropertyManagerContainer

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection(1);
			containers.Add(m_font, PropertyIndex.Font);
			return containers;
		}

		[CLSCompliant(false)]
		protected virtual void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations,
			out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);

			isAnyPropertySet = false;
			isAnyPropertyDirty = false;
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, PropertyIndex.Font,
				reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations,
			out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected virtual void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, PropertyIndex.Font,
				reverseOperations);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		protected virtual void ResetDirty()
		{
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		protected virtual void MakeSetDirty()
		{
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}

		#endregion

		#region Export and import

		/// <summary>
		/// Writes the gauge to <paramref name="stream"/>. Templates hold the appearance only.
		/// </summary>
		public void Export(FileFormat format, Stream stream)
		{
			if (stream == null)
				throw new ArgumentNullException("stream");

			IPersistWriter writer;
			if (format == FileFormat.Xml || format == FileFormat.XmlTemplate)
			{
				writer = new PersistXmlWrite(stream, CultureInfo.InvariantCulture);
			}
			else
			{
				writer = new PersistBinaryWrite(stream);
			}

			try
			{
				GaugeUtils.Start(writer, format, this);
				((IPersistable)this).Save(writer);
			}
			finally
			{
				writer.Dispose();
			}
		}

		/// <summary>
		/// Reads the gauge from <paramref name="stream"/>, written by <see cref="Export(FileFormat, Stream)"/>
		/// with the same format.
		/// </summary>
		public void Import(FileFormat format, Stream stream)
		{
			if (stream == null)
				throw new ArgumentNullException("stream");

			IPersistReader reader;
			if (format == FileFormat.Xml || format == FileFormat.XmlTemplate)
			{
				reader = new PersistXmlRead(stream, CultureInfo.InvariantCulture);
			}
			else
			{
				reader = new PersistBinaryRead(stream);
			}

			// The tree is built on first use; the scales it creates are the collections Load fills.
			GC.KeepAlive(RootNode);
			try
			{
				GaugeUtils.Start(reader, format, this);
				((IPersistable)this).Load(reader);
			}
			finally
			{
				reader.Dispose();
			}
		}

		/// <summary>
		/// Draws the gauge into a bitmap of <paramref name="size"/> pixels and writes it to
		/// <paramref name="stream"/> in <paramref name="format"/>.
		/// </summary>
		public void Export(ImageFormat format, Stream stream, Size size)
		{
			if (format == null)
				throw new ArgumentNullException("format");
			if (stream == null)
				throw new ArgumentNullException("stream");

			using (Bitmap bitmap = new Bitmap(size.Width, size.Height))
			{
				RenderToBitmap(bitmap);
				bitmap.Save(stream, format);
			}
		}

		/// <summary>
		/// Renders the gauge into <paramref name="bitmap"/>. The rendering system follows the bitmap for
		/// the time of the drawing and the control again afterwards.
		/// </summary>
		private void RenderToBitmap(Bitmap bitmap)
		{
			ContextRenderingSystem renderingSystem = RenderingSystem;
			IRenderingContext controlContext = m_activeContext;
			BitmapRenderingContext bitmapContext = new BitmapRenderingContext(bitmap, m_license, true);
			try
			{
				m_activeContext = bitmapContext;
				renderingSystem.RenderingContext = bitmapContext;
				InvalidateTree();
				using (Graphics graphics = Graphics.FromImage(bitmap))
				{
					IGraphicsEx g = new GraphicsEx(graphics, false);
					try
					{
						Draw(g);
					}
					finally
					{
						g.Dispose();
					}
				}
			}
			finally
			{
				m_activeContext = controlContext;
				renderingSystem.RenderingContext = controlContext;
				bitmapContext.Dispose();
				InvalidateTree();
			}
		}

		#endregion
	}
}
