/*
 * Timer control for tool tips: stop with a next interval or with disposal, then start again.
 */
using System;

namespace DravoTec.WinForms.Gauge.UI {
	internal interface ITimerTip : IDisposable {
		void StopTimer(int nextInterval, bool dispose);
		void StartTimer();
	}
}
