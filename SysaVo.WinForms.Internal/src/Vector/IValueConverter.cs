namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// Converts a bound value before a binding pushes it into its target property. The converter is
	/// a keyed resource named in the binding text, and the parameter is the binding's
	/// ConverterParameter text (null when none is given).
	/// </summary>
	public interface IValueConverter
	{
		object Convert(object value, object parameter);
	}
}
