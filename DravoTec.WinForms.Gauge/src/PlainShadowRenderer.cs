using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Used to accelerate the rendering of shadows.
	/// </summary>
	internal class PlainShadowRenderer : ShadowRenderer
	{
		public PlainShadowRenderer(BaseGauge gauge) : base(gauge) { }

		/// <summary>
		/// Gets transparency.
		/// </summary>
		protected override byte Transparency { get { return 80; } }

		/// <summary>
		/// Draws the shadow with the plain pen.
		/// </summary>
		/// <param name="cacheItem"></param>
		/// <param name="g"></param>
		protected override void DrawShadow(CacheItem cacheItem, IGraphicsEx g)
		{
			// The cached path is drawn directly at this renderer's transparency of 80, with no
			// bitmap step.
			DrawShadowPath(cacheItem, g);
		}
	}
}
