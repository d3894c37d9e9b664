/*
 * Keeps one CachedImage per image name, created on first lookup and reused afterwards, so every
 * leaf drawing that image shares its built vector data. When the resource library finishes a
 * clear, every cached image is disposed and the table is emptied. Dispose does the same and then
 * detaches from that event.
 */
using SysaVo.WinForms.Internal;
using System;
using System.Collections;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class LocalImageCache : DravoTec.WinForms.Gauge.Customization.IHasGdiCache, IDisposable
	{
		readonly Hashtable m_cache;

		public LocalImageCache()
		{
			m_cache = new Hashtable();
			DravoTec.WinForms.Gauge.Customization.ResourceLibrary.Current.ClearComplete += new EventHandler(CurrentResourceLibrary_ClearCompleted);

		}

		void CurrentResourceLibrary_ClearCompleted(object sender, EventArgs e)
		{
			DisposeCache();
		}

		public bool Contains(DravoTec.WinForms.Gauge.Customization.MetaDataImage metaData)
		{
			// Only the name matters, so two metadata objects with the same ImageName map to one
			// entry.
			return m_cache.ContainsKey(metaData.ImageName);
		}

		#region IHasGdiCache Membres

		/// <summary>
		/// Releases only GDI resources, while the images and entries stay.
		/// </summary>
		public void DisposeGdiCache()
		{
			foreach (DictionaryEntry item in m_cache)
			{
				((CachedImage)item.Value).DisposeGdiCache();
			}
		}

		#endregion

		private void DisposeCache()
		{
			foreach (DictionaryEntry item in m_cache)
			{
				((CachedImage)item.Value).Dispose();
			}
			m_cache.Clear();

		}

		public void Dispose()
		{
			DisposeCache();

			DravoTec.WinForms.Gauge.Customization.ResourceLibrary.Current.ClearComplete -= new EventHandler(CurrentResourceLibrary_ClearCompleted);
		}

		public CachedImage this[DravoTec.WinForms.Gauge.Customization.MetaDataImage metaData]
		{
			get
			{
				// The Hashtable indexer yields null for a missing name. The first metadata seen
				// for a name is the one kept.
				CachedImage ci = m_cache[metaData.ImageName] as CachedImage;

				if (ci == null)
				{
					ci = new CachedImage(metaData);
					m_cache[metaData.ImageName] = ci;
				}

				return ci;
			}
		}

		public CachedImage this[string imageName]
		{
			get
			{
				// If no entry exists, it is created from a metadata object built from the name
				// alone.
				return this[new DravoTec.WinForms.Gauge.Customization.MetaDataImage(imageName)];
			}
		}
	}

}
