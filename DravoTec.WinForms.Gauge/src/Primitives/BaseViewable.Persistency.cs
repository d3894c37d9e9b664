/*
 * Writes and reads BaseViewable's Visible, LayerIndex and LayerCacheType through the named-value
 * persistence interfaces. Each value is written only when the property manager says it should be
 * serialized. On load, a master reader resets a value to its default when it is missing or fails
 * to read. Annotation's overrides call these methods first.
 */
using System;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
	using IPropertyManagerContainer = SysaVo.WinForms.Internal.IPropertyManagerContainer;

	partial class BaseViewable : IPersistable, IPropertyManagerContainer
	{
		/// <summary>
		/// The explicit interface members forward to the protected virtual methods, so subclass
		/// overrides run.
		/// </summary>
		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}

		[CLSCompliant(false)]
		protected virtual void Save(IPersistWriter writer)
		{
			bool success = false;
			if(success) return;

			Properties.Save(writer);
			IPersistBase rootWriter = writer;
			PersistableStyle rootWriterStyle=rootWriter.Style;

			if(Properties.ShouldSerialize(writer, PropertyIndex.Visible)) writer.Write("Visible", m_visible);
			if(Properties.ShouldSerialize(writer, PropertyIndex.LayerIndex)) writer.Write("LayerIndex", m_layerIndex);
			if(Properties.ShouldSerialize(writer, PropertyIndex.LayerCacheType)) 
				writer.WriteEnum("LayerCacheType", (ulong) m_layerCacheType, typeof(LayerCacheType));
		}

		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}

		[CLSCompliant(false)]
		protected virtual void Load(IPersistReader reader)
		{
			bool success = false;
			if( success ) return;

			Properties.Load(reader);

			IPersistBase rootReader = reader;
			PersistableStyle rootReaderStyle=rootReader.Style;

			// A reader without the Designer style flag is a master reader. Designer readers keep
			// the existing value when one is absent.
			bool isMasterReader = (rootReaderStyle & PersistableStyle.Designer) == PersistableStyle.None;

			success = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.Visible)) {
				bool visible = false;
				success = reader.Read("Visible", ref visible);
				if(success) m_visible = Properties.Set(visible, PropertyIndex.Visible);
			}
			if(isMasterReader && !success) ResetVisible();

			success = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.LayerIndex)) {
				int layerIndex = 0;
				success = reader.Read("LayerIndex", ref layerIndex);
				if(success) m_layerIndex = Properties.Set(layerIndex, PropertyIndex.LayerIndex);
			}
			if(isMasterReader && !success) ResetLayerIndex();

			// LayerCacheType is read only from file version 8 or later. Older files leave the
			// current value unchanged, even for master readers.
			if(rootReader.FileVersion>=8) {
				success = false;
				if(Properties.ShouldSerialize(reader, PropertyIndex.LayerCacheType)) {
					LayerCacheType layerCacheType = (LayerCacheType) reader.ReadEnum("LayerCacheType", typeof(LayerCacheType), out success);
					if(success) m_layerCacheType = Properties.Set(layerCacheType, PropertyIndex.LayerCacheType);
				}
				if(isMasterReader && !success) ResetLayerCacheType();
			}
		}
	}
}
