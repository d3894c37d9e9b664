namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// The object that collects what the parser registers while reading a template: the named
	/// bindings and the keyed resources that StaticResource references look up.
	/// </summary>
	public interface IDrawableContainer
	{
		BindingCollection Bindings { get; }

		ResourceDictionary Resources { get; }
	}
}
