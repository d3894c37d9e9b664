/*
 * Base for leaf values filled from element text and read back through GetValue.
 */
namespace SysaVo.WinForms.Internal.Vector
{
	internal abstract class XamlValueBase : XamlObject
	{
		public abstract override bool AddChild(object child);

		public abstract object GetValue();

		protected XamlValueBase()
		{
		}
	}
}
