/*
 * Wraps one image's metadata and builds its VectorialImage only when first needed, then serves
 * size, location, shapes and masks from that instance. It owns a ShapeGdiCache that it passes to
 * every draw until DisposeGdiCache releases it. CreateLeaf hands this instance to an ImageLeaf, so
 * several leaves can share one built image. Orientation, Center and sub hit tests come straight
 * from the metadata and never build the image.
 */
using System;
using System.Drawing;
using DravoTec.WinForms.Gauge.HitDetection;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class CachedImage : IDisposable, IHasGdiCache
	{
		private const Orientation s_defaultOrientation = Orientation.Horizontal;

		VectorialImage m_image;
		readonly BaseMetaDataImage m_metaData;
		readonly ShapeGdiCache m_cache;
        bool m_dispose;
				
		public CachedImage(BaseMetaDataImage metaData)
		{
			m_metaData = metaData;
			m_cache = new ShapeGdiCache();
		}

		public void DisposeGdiCache()
		{
			m_cache.Dispose();
		}

		/// <summary>
		/// Releases the GDI cache, then the built image if one exists.
		/// </summary>
		public void Dispose()
		{
			DisposeGdiCache();
			if (m_image != null)
			{
				m_image.Dispose();
				m_image = null;
			}
			m_dispose = true;
		}

		public GraphicalLeaf CreateLeaf(DravoTec.WinForms.Gauge.HitDetection.IHitTestTarget target, DravoTec.WinForms.Gauge.Primitives.IColorable colorable)
		{
			return new ImageLeaf(target, colorable, this);
		}

		public GraphicalLeaf CreateLeaf(IHitTestTarget target, IColorable colorable, Flipping flipping, SymmetricProjection projection)
		{
			return new ImageLeaf(target, colorable, this, flipping, projection);
		}

		public Orientation Orientation
		{
			get
			{
				return m_metaData.Orientation;
			}
		}

		public VectorialImage Image
		{
			get
			{
				// The first access builds the image from the metadata, and later reads return that
				// same instance.
				if (m_image == null)
				{
					m_image = m_metaData.CreateImage();
				}

				return m_image;
			}
		}

		public PointF Center
		{
			get
			{
				return m_metaData.Center;
			}
		}


		internal SubHitTest[] CloneSubHitTests()
		{
			return m_metaData.CloneSubHitTests();
		}

		public SizeF Size
		{
			get
			{
				return Image.Size;
			}
		}

		/// <summary>
		/// Reading this builds the image if needed. It returns true as soon as one shape has any
		/// mask type set.
		/// </summary>
		public bool HasMasks
		{
			get
			{
				foreach (VectorialShape sh in Image.Shapes)
				{
					if (sh.Masks != MaskTypes.None)
					{
						return true;
					}
				}

				return false;
			}
		}

		public PointF Location
		{
			get
			{
				return Image.Location;
			}
		}

		internal VectorialShapeCollection Shapes
		{
			get
			{
				return Image.Shapes;
			}
		}

		internal void Draw(SysaVo.WinForms.Internal.IGraphicsEx g, MaskCollection masks, MaskGdiCache brushCache)
		{
			VectorialImage vectorialImage = Image;

			vectorialImage.Draw(g, m_cache, brushCache, masks);
		}

		/// <summary>
		/// Uses a mask brush cache that lives for this one draw only. The other overload lets a
		/// caller share one cache across several draws.
		/// </summary>
		internal void Draw(SysaVo.WinForms.Internal.IGraphicsEx g, MaskCollection masks)
		{
			MaskGdiCache brushCache = new MaskGdiCache();
			Draw(g, masks, brushCache);
			brushCache.Dispose();
		}

		internal MaskCollection CreateDefaultMasks()
		{
			return Image.CreateDefaultMasks();
		}


    }
}
