namespace DravoTec.WinForms.Gauge.Primitives {
	/// <summary>
	/// Identifies a gauge element which supports Antialiasing option per section
	/// </summary>
	/// <remarks>The IHasAntialiasing interface has been created to facilitate the
	/// management of gauge elements supporting Antialiasing.
	/// </remarks>
	public interface IHasAntialiasing {
		/// <summary>Get or set the Antialiasing option for a given element</summary>
		AntialiasingModes Antialiasing {
			// Set per element, so one gauge can mix antialiased and non-antialiased sections.
			get;
			set;
		}
	}
}
