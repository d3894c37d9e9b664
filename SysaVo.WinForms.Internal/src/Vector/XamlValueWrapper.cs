/*
 * Lets the parser fill a value object as a tree node, yet hand its caller the plain value instead.
 */
namespace SysaVo.WinForms.Internal.Vector
{
	internal sealed class XamlValueWrapper
	{
		private XamlValueBase valueObject;
		public XamlValueWrapper(XamlValueBase valueObject)
		{
			this.valueObject = valueObject;
		}

		public IXamlObject GetXamlObject()
		{
			return valueObject;
		}

		public object GetValue()
		{
			return valueObject.GetValue();
		}
	}
}
