using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Represents a labeled element with a graphical and a textual part
	/// </summary>
	[EldevexDocumentation(true)]
	public interface ILabeledElement: IElement, ISizeable, IColorable, IHasPosition {
		/// <summary>
		/// Gets the label attributes from the given element
		/// </summary>
		LabelAttributes Label {get;}

		/// <summary>
		/// Returns the parent section (see BaseSection)
		/// </summary>
		BaseSection RelatedBaseSection {get;}

		/// <summary>
		/// Returns the format of the given element
		/// </summary>
		IHasFormat Formatter {get;}
	}
}
