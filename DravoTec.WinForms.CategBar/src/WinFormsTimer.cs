/*
 * Adapts IEventRegistry to a Windows Forms timer whose Tick runs the handler on the UI thread
 * every interval milliseconds until ClearSubscriptions disables and disposes it.
 */
using System;
using System.Windows.Forms;

namespace DravoTec.WinForms.CategBar
{
	internal sealed class WinFormsTimer : IEventRegistry
	{
		private Timer timer = null;

		public WinFormsTimer()
		{
		}

		#region IEventRegistry Members

		void IEventRegistry.Subscribe(int interval, EventHandler handler)
		{
			// Each call builds and starts a new timer held in the single field.
			timer = new Timer();
			timer.Interval = interval;
			timer.Tick += handler;
			timer.Enabled = true;
		}

		void IEventRegistry.ClearSubscriptions()
		{
			if (timer != null)
			{
				timer.Enabled = false;
				timer.Dispose();
				timer = null;
			}
		}

		#endregion

	}
}
