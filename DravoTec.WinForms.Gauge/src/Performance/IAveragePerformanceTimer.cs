namespace DravoTec.WinForms.Gauge.Performance {
	/// <summary>
	/// Represents a performance timer measuring the average time elapsing when something specific occurs, rather than the
	/// total time accumulated
	/// </summary>
	internal interface IAveragePerformanceTimer : IAveragePerformance {
		/// <summary>Starts (or resumes if it was paused) the counter</summary>
		void StartOrResume();

		/// <summary>Pauses the timer. To restart it, call StartOrResume()</summary>
		/// <remarks>This method must be called before the Stop() method to calculate the average</remarks>
		void Pause();

		/// <summary>Stops the timer, and notifies the performance container that an operation has been executed. Call Pause() before calling this method</summary>
		void Stop();
	}
}
