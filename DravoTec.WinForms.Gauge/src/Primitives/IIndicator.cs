using System;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies an element as an indicator
	/// </summary>
	[EldevexDocumentation(true)]
	public interface IIndicator: IElement {
		/// <summary>Retrieves the numeric formatted version of the value</summary>
		object DisplayedValue {
			// The value after the indicator's format has been applied. It may differ from Value.
			get;
		}

		/// <summary>Retrieves or changes the indicator value</summary>
		object Value {
			// Raw value. Setting it raises UnderlyingValueChanged.
			get;
			set;
		}

		/// <summary>Retrieves or changes the numerical (double) value of the indicator</summary>
		double NumericalValue {
			// Value as a double, for layout and scale computations.
			get;
			set;
		}

		/// <summary>Returns the value passed in parameter as a String using the indicator's format.</summary>
		/// <param name="value">Value to format</param>
		/// <returns>Formatted value</returns>
		string FormatValue(object value);

		/// <summary>This event is raised when the value property changes</summary>
		event EventHandler UnderlyingValueChanged;
	}
}
