using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Renders a 3D shadow effect.
	/// </summary>
	internal abstract class ShadowRenderer : System.IDisposable
	{
		private BaseGauge m_gauge;

		/// <summary>
		/// Shadow offset per pixel of context size along the orientation axis; a 500 pixel wide
		/// horizontal context gives 0.007 * 500 = 3.5 in both X and Y.
		/// </summary>
		private const float c_offsetPerPixel = 0.007f;

		/// <summary>
		/// Shadow color.
		/// </summary>
		private System.Drawing.Color Color { get { return System.Drawing.Color.FromArgb(this.Transparency, System.Drawing.Color.Black); } }
		/// <summary>
		/// Depends on the implementaiton, shadow transparency.
		/// </summary>
		protected abstract byte Transparency { get; }
		/// <summary>
		/// Since the gauge is the owner of the shadow renderer 
		/// the cache of the paths is taken from the gauge and 
		/// it's important to stay in sync.
		/// </summary>
		protected BaseGauge RelatedGauge { get { return m_gauge; } }

		/// <summary>
		/// It is important that when ever is changed with the gauge/scale (owning the shadow renderer) 
		/// to discard the shadow cache (using the <see cref="ClearCache"/> method).
		/// </summary>
		/// <param name="gauge"></param>
		internal ShadowRenderer(BaseGauge gauge)
		{
			m_gauge = gauge;
			m_cache = new Hashtable();
		}

		/// <summary>
		/// Disposes.
		/// </summary>
		public void Dispose()
		{
			this.ClearCache();
		}

		/// <summary>
		/// In screen coordinates, the amount by which the path should be 
		/// translated when drawing the shadow. Used also for computin 
		/// when the mouse is down over the shadow.
		/// </summary>
		/// <param name="item"></param>
		/// <returns></returns>
		private PointF GetOffset(CacheItem item)
		{
			// The item argument is not read; the offset depends only on the rendering system's
			// orientation and context size, so it is the same for every cached leaf.
			int size;

			if (m_gauge.RenderingSystem.Orientation == Customization.Orientation.Horizontal)
				size = m_gauge.RenderingSystem.ContextSize.Width;
			else
				size = m_gauge.RenderingSystem.ContextSize.Height;

			float offset = c_offsetPerPixel * size;

			return new PointF(offset, offset);
		}

		/// <summary>
		/// Creates a path that can be used to check whether the mouse pointer falls within the shadow.
		/// </summary>
		/// <param name="leaf"></param>
		/// <returns></returns>
		public GraphicsPath CreateShadowHitTestPath(GraphicalLeaf leaf)
		{
			CacheItem item = this[leaf];

			// Both the path and the transform are cloned so the transforms below never change the
			// cached shadow used for drawing.
			GraphicsPath ret = (GraphicsPath)item.Path.Clone();
			Matrix xfm = item.Transform.Clone();

			PointF offset = this.GetOffset(item);

			// Appending the translation applies the offset after the leaf transform, in the same
			// order RenderShadow uses, so the hit-test area lines up with the drawn shadow.
			xfm.Translate(offset.X, offset.Y, MatrixOrder.Append);
			ret.Transform(xfm);

			// get the transform in item coordinates
			xfm = item.Transform.Clone();
			// Mapping back through the inverse puts the result in the leaf's own coordinates, so
			// the net effect is the screen offset expressed in item space.
			xfm.Invert();
			ret.Transform(xfm);

			return ret;
		}

		/// <summary>
		/// Represents a cached shadow path and the associated information.
		/// All of this has to be invalid in case DPI changes, Window/ClientRectangle changes 
		/// and scale angles and space changes.
		/// The System.Drawing.Brush.CreatePen method takes as second parameter a measure 
		/// corresponding the thickness of a one pixel line. The BaseGauge provides this 
		/// by (computing it in its construction) in the <see cref="BaseGauge.PixelSize"/> property. 
		/// At the construction of the gauge, the <see cref="BaseGauge.PixelSizeNeedsUpdate"/> is 
		/// set to true so that this property is correctly computed.
		/// </summary>
		protected class CacheItem : System.IDisposable
		{
			private readonly System.Drawing.RectangleF m_bounds;
			private readonly float m_pixelSize;
			private readonly GraphicsPath m_path;
			private readonly bool m_hasThickness;
			private System.Drawing.Drawing2D.Matrix m_transform;

			public CacheItem(CacheItem cacheItem)
			{
				m_bounds = cacheItem.Bounds;
				m_pixelSize = cacheItem.PixelSize;
				m_path = cacheItem.Path;
				m_hasThickness = cacheItem.HasThickness;
				m_transform = cacheItem.Transform;
			}

			/// <summary>
			/// The item keeps the graphics transform of the first render; after layout, DPI or
			/// orientation changes ClearCache must be called or stale geometry is reused.
			/// </summary>
			public CacheItem(GraphicalLeaf leaf, IGraphicsEx g)
			{
				m_path = leaf.ShadowPath;
				m_bounds = m_path.GetBounds();
				m_pixelSize = ShareUtils.ComputePixelSize(1, g.Transform);
				m_hasThickness = leaf.HasThickness;
				m_transform = g.Transform;
			}

			/// <summary>
			/// If enabled, the shadow of the leaf is a rectangle.
			/// </summary>
			public bool HasThickness { get { return m_hasThickness; } }
			/// <summary>
			/// Shadow bounds.
			/// </summary>
			public RectangleF Bounds { get { return m_bounds; } }
			/// <summary>
			/// Pixel size as computed by <see cref="BaseGauge.PixelSize"/>.
			/// </summary>
			public float PixelSize { get { return m_pixelSize; } }
			/// <summary>
			/// Shadow path.
			/// </summary>
			public GraphicsPath Path { get { return m_path; } }
			/// <summary>
			/// Transform.
			/// </summary>
			public Matrix Transform { get { return m_transform; } }

			/// <summary>
			/// Disposes.
			/// </summary>
			public virtual void Dispose()
			{
				// Only the transform is disposed here; the path comes from the leaf and is not
				// disposed by the cache.
				m_transform.Dispose();
			}
		}

		/// <summary>
		/// Keyed by the leaf's Target, so leaves sharing a target share one cached shadow.
		/// </summary>
		private Hashtable m_cache;

		/// <summary>
		/// Each shadow renderer holds a cache in order to reuse the shadow path. The path need to be 
		/// recreated each time the orientation changes, by the change on the DPI settings or whenever 
		/// something related with coodinates changes: padding, scale angles, labels etc.
		/// The shadow renderer is owned by the @see Gauge and when changes occur the cache of the paths 
		/// for (at least) the 3 scales needs to be cleaned.
		/// </summary>
		public void ClearCache()
		{
			// Every item is disposed before the table is emptied so that transforms, and bitmaps
			// in derived items, are released.
			CacheItem cacheItem;
			foreach (DictionaryEntry item in m_cache)
			{
				cacheItem = (CacheItem)item.Value;
				cacheItem.Dispose();
			}
			m_cache.Clear();
		}

		private CacheItem this[GraphicalLeaf leaf]
		{
			get
			{
				// Returns null when nothing is cached for the target, which RenderShadow uses as
				// the signal to build the entry.
				return (CacheItem)m_cache[leaf.Target];
			}
			set
			{
				m_cache[leaf.Target] = value;
			}
		}

		protected virtual CacheItem CreateCache(GraphicalLeaf leaf, IGraphicsEx g)
		{
			return new CacheItem(leaf, g);
		}

		protected Matrix CreateInitialTransform()
		{
			return m_gauge.RenderingSystem.CreateInitialTransform();
		}

		/// <summary>
		/// Having the cached item, draws the shadow.
		/// </summary>
		/// <param name="cacheItem"></param>
		/// <param name="g"></param>
		protected void DrawShadowPath(CacheItem cacheItem, IGraphicsEx g)
		{
			// Leaves without thickness get an outline only, while leaves with thickness get a
			// filled shadow.
			if ( !cacheItem.HasThickness )
			{
				using (Pen pen = new Pen(this.Color, cacheItem.PixelSize))
				{
					g.PaintPath(null, pen, cacheItem.Path);
				}
			}
			else 
			{
				using (SolidBrush brush = new SolidBrush(this.Color))
				{
					g.PaintPath(brush, null, cacheItem.Path);
				}
			}
		}

		/// <summary>
		/// Renders a shadow using the currently set shading type.
		/// </summary>
		/// <param name="g"></param>
		internal void RenderShadow(GraphicalLeaf leaf, IGraphicsEx g)
		{
			// The state is saved so that the offset translation below does not leak into drawing
			// that happens after the shadow.
			object savedState = g.Save();
			CacheItem item = this[leaf];
			if (item == null)
				item = this[leaf] = CreateCache(leaf, g);

			// The result is discarded, so a transform that differs from the cached one does not
			// cause a rebuild.
			GaugeUtils.AreMatricesEqual(g.Transform, item.Transform);

			PointF offset = this.GetOffset(item);
			// The offset is appended so it moves the shadow in screen space after the current
			// transform, keeping it the same on screen at any zoom.
			g.TranslateTransform(offset.X, offset.Y, MatrixOrder.Append);

			DrawShadow(item, g);
			g.Restore(savedState);
		}

		/// <summary>
		/// Draws a shadow effect.
		/// </summary>
		/// <param name="g"></param>
		protected abstract void DrawShadow(CacheItem item, IGraphicsEx g);
	}
}
