namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// Multiplies a float value by a factor that is given as text.
	/// </summary>
	internal class MultiplyConverter : XamlObject, IValueConverter
	{
		object IValueConverter.Convert(object value, object factorText)
		{
			// value must be a boxed float; a double or int throws InvalidCastException.
			float w = (float) value;
			// Parsed with the invariant culture, like the other numbers in the markup.
			float factor = float.Parse(factorText.ToString(), System.Globalization.CultureInfo.InvariantCulture);
			return w * factor;
		} // IValueConverter.Convert
	} // MultiplyConverter
}
