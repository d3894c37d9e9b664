namespace DravoTec.WinForms.Gauge.Performance {
	/// <summary>
	/// Represents a performance counter measuring the number of times a specific operation has been executed
	/// </summary>
	internal interface IAveragePerformanceCounter : IAveragePerformance {
		/// <summary>Increments the count of the current operation</summary>
		void Increment();

		/// <summary>Notifies the container that the operation for which the count
		/// is taken has been executed</summary>
		void EndOperation();
	}
}
