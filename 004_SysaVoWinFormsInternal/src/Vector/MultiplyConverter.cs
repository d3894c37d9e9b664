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
			// float.Parse uses the current culture, so the decimal separator must follow it.
			float factor = float.Parse(factorText.ToString());
			return w * factor;
		} // IValueConverter.Convert
	} // MultiplyConverter
}
