namespace DravoTec.WinForms.Gauge.Performance {
	/// <summary>
	/// Represents a performance indicator providing an average
	/// </summary>
	internal interface IAveragePerformance {
		/// <summary>Retrieves the average of the indicator</summary>
		float Average {
			// Read this only when IsAverageAvailable is true. Before any operation has been
			// recorded there is nothing to average, and the value is meaningless.
			get;
		}

		/// <summary>Indicates whether the average is available</summary>
		bool IsAverageAvailable {
			// Check this before reading Average, so that an empty indicator is not reported as a
			// real zero.
			get;
		}

		/// <summary>Name of the indicator</summary>
		string Name {
			// Identifies the indicator in the performance summary dump.
			get;
		}
	}
}
