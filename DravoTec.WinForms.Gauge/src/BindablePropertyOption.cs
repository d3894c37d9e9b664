namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies whether method GetBindableProperties should include root bindable properties or only child bindable properties 
	/// </summary>
	[System.Reflection.Obfuscation(Feature="renaming")]
	internal enum BindablePropertyOption
	{
		/// <summary>
		/// All properties bindable on root element and childs should be taken into account
		/// </summary>
		IncludeRootBindableProperties,
		/// <summary>
		/// Only that there were only some properties bindable on childs element and on root element and not on child, those properties 
		/// should be displayed available for binding
		/// </summary>
		None
	};
}
