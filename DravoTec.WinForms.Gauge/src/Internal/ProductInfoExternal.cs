/*
 * Exposes the shared single ProductInfo instance as an IProductInfo for gauge code.
 */
namespace DravoTec.WinForms.Gauge.Internal {
	public static class ProductInfoExternal {
		public static SysaVo.WinForms.Internal.IProductInfo GetProductInfo() {
			return SysaVo.WinForms.Internal.Singleton<SysaVo.WinForms.Internal.ProductInfo>.Instance;
		}
	}
}
