using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element that may have a format (numeric or custom)
	/// </summary>
	public interface IHasFormat: IElement {
		/// <summary>
		/// Gets the format used for the format checkbox
		/// </summary>
		ValueFormat Format {get;}

		/// <summary>
		/// Gets the format link allowing to share labels, either indicators or range-related
		/// </summary>
		IHasFormat FormatLink {get;}

		/// <summary>
		/// Gets the parent section (see BaseSection)
		/// </summary>
		BaseSection RelatedBaseSection {get;}
	}
}
