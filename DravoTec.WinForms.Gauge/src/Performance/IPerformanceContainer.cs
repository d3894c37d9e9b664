namespace DravoTec.WinForms.Gauge.Performance {
	/// <summary>
	/// Stores performance indicators, which can be used to debug or profile the application
	/// </summary>
	internal interface IPerformanceContainer {
		/// <summary>
		/// Generates a detailed string containing information about the various performance indicators returned until now.
		/// </summary>
		/// <returns>A performance summary dump</returns>
		string PerformanceSummary();

		/// <summary>
		/// Returns the specified timer.</summary>
		/// <param name="timerType">Type of the timer.</param>
		/// <returns>Instance of the specified timer</returns>
		IAveragePerformanceTimer Timer(TimerType timerType);

		/// <summary>
		/// Returns the specified counter.</summary>
		/// <param name="counterType">Type of the counter.</param>
		/// <returns>Instance of the specified counter</returns>
		IAveragePerformanceCounter Counter(CounterType counterType);
	}
}
