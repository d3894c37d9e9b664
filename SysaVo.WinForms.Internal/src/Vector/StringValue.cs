/*
 * Keeps an element's text as a string; each later text child replaces the earlier one.
 */
namespace SysaVo.WinForms.Internal.Vector
{
	internal class StringValue : XamlValueBase
	{
		private string value;
		public override bool AddChild(object child)
		{
			value = child.ToString();
			return true;
		}

		public override object GetValue()
		{
			return value;
		}

		public StringValue()
		{
		}
	}
}
