using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element of a collection
	/// </summary>
	public interface IElementItem: ITreeElement {
		/// <summary>Gets the collection which the element is part of</summary>
		ElementItemCollection Collection {get;}

		/// <summary>
		/// Sets the collection which the element is part of</summary>
		void SetCollection(ElementItemCollection collection, int index);
	}
}
