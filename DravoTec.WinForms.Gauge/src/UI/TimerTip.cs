/*
 * Wraps a Windows Forms timer that calls the given handler every nextInterval milliseconds once it
 * is started.
 */
using System;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge.UI
{
  internal sealed class TimerTip : Timer, ITimerTip
  {
    public TimerTip(EventHandler handler, int nextInterval)
    {
      Interval = nextInterval;
      Tick += handler;
    }

		#region ITimerTip Members

		void ITimerTip.StopTimer(int nextInterval, bool dispose)
    {
      Stop();
      // Passing Timeout.Infinite keeps the current interval instead of assigning -1.
      if (nextInterval != System.Threading.Timeout.Infinite)
      {
        Interval = nextInterval;
      }

      if (dispose)
      {
        Dispose();
      }
    }

    void ITimerTip.StartTimer()
    {
      Start();
    }
		#endregion
	}
}
