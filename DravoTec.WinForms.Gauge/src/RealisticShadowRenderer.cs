/*
 * Softens shadows by drawing each leaf's shadow path once into a small bitmap, then stretching
 * that bitmap when painting. CreateCache fills the bitmap when the base renderer caches a leaf,
 * and DrawShadow reuses it on later paints until the cache is cleared.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	internal class RealisticShadowRenderer : ShadowRenderer
	{
		private class BitmapCacheItem : CacheItem
		{
			private System.Drawing.Bitmap m_bitmap;

			public BitmapCacheItem(CacheItem item, Bitmap bitmap) : base(item)
			{
				m_bitmap = bitmap;
			}

			public Bitmap Bitmap { get { return m_bitmap; } }

			public override void Dispose()
			{
				// The bitmap is owned here, and the base then disposes the transform.
				m_bitmap.Dispose();
				base.Dispose();
			}
		}
		/// <summary>
		/// What does not blurs. In pixels.
		/// </summary>
		private const float Blur = 3f;

		public RealisticShadowRenderer(BaseGauge gauge) 
			: base(gauge) {}

		/// <summary>
		/// Gets transparency.
		/// </summary>
		protected override byte Transparency { get { return 128; } }

		protected override CacheItem CreateCache(GraphicalLeaf leaf, IGraphicsEx g)
		{
			CacheItem item = new CacheItem(leaf, g);

			// The bitmap size is the bounds in pixels divided by Blur: bounds 90 wide at pixel
			// size 1 give ceil(90 / 1 / 3) = 30 pixels.
			Bitmap bitmap = new Bitmap((int)Math.Ceiling(item.Bounds.Width / item.PixelSize / Blur), (int)Math.Ceiling(item.Bounds.Height / item.PixelSize / Blur));

			using (Graphics g2 = Graphics.FromImage(bitmap))
			{
				using (Matrix xfm = ShareUtils.CreateInvertedMatrix())
				{
					float scale = bitmap.Width / item.Bounds.Width;
					xfm.Scale(scale, scale);
					xfm.Translate(-item.Bounds.X, item.Bounds.Y);
					xfm.Scale(1 / Blur, 1 / Blur);

					g2.Transform = xfm;
					g2.SmoothingMode = SmoothingMode.AntiAlias;
					this.DrawShadowPath(item, new GraphicsEx(g2));
				}
			}

			return new BitmapCacheItem(item, bitmap);
		}

		protected override void DrawShadow(CacheItem cacheItem, IGraphicsEx g)
		{
			// The cast holds because CreateCache in this class returns only BitmapCacheItem.
			BitmapCacheItem item = (BitmapCacheItem)cacheItem;

			g.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
			// Keeps the Internal flag and turns on smoothing so the upscaled edges blend.
			g.Smooth = (g.Smooth & SmoothFlags.Internal) | SmoothFlags.Smooth;
			g.DrawImage(item.Bitmap, new RectangleF(new PointF(item.Bounds.X * Blur, item.Bounds.Y * Blur), new SizeF(item.Bounds.Width * Blur, item.Bounds.Height * Blur)),
				0, 0, item.Bitmap.Width, item.Bitmap.Height, GraphicsUnit.Pixel);
		}
	}
}
