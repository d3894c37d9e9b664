/*
 * Holds a member of the enum type given at construction, parsed by name from element text;
 * Enum.Parse is case-sensitive and throws on unknown names.
 */
using System;
namespace SysaVo.WinForms.Internal.Vector
{
	internal class EnumValue : XamlValueBase
	{
		private object value;
		private Type enumType;
		public EnumValue(Type enumType)
		{
			this.enumType = enumType;
		}

		public override bool AddChild(object child)
		{
			value = Enum.Parse(enumType, child.ToString());
			return true;
		}

		public override object GetValue()
		{
			return value;
		}
	}
}
