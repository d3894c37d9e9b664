using System.Reflection;

namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Describes gauge children types to differentiate when their location changes
	/// </summary>
	[Obfuscation(Exclude = true)]
	enum GaugeInnerElement {
		/// <summary>Inner gauge</summary>
		InnerGauge = 1,

		/// <summary>Title</summary>
		Title = 2,

		/// <summary>Image</summary>
		Image = 3,
	}
}
