namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// Holds a double read from the element's text content.
	/// </summary>
	internal class DoubleValue : XamlValueBase
	{
		private double value;
		public override bool AddChild(object child)
		{
			// Parses with the invariant culture and throws on text that is not a number.
			value = double.Parse(child.ToString(), System.Globalization.CultureInfo.InvariantCulture);
			return true;
		}

		public override object GetValue()
		{
			return value;
		}

		public DoubleValue()
		{
		}
	}
}
