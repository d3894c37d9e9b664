using System;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Use this class, by creating an object of this class, to get a tool tip to your Gauge controls.
	/// </summary>
	/// <remarks>
	/// Use this class, by creating an object of this class, to get a tool tip to your chart controls.
	/// <para>Once you have an object of this class, that object will be responsible for raising a new tool tip for the appropriate values of hit tests.</para>
	/// <para>If you instantiate this class, the tooltips are shown automatically, whenever the mouse hovers over the instance of the BaseGauge for which this class was instantiated.</para>
	/// </remarks>
	internal class  ToolTipProvider: IDisposable
	{

		readonly ToolTip m_tipControl;
		readonly Timer m_toolTimer, m_disableTimer;
		readonly BaseGauge m_gauge;

		bool m_justSetToolTip;
		System.Drawing.Point m_oldMouseMove;

		/// <summary>
		/// Returns whether the tip is enabled or not.
		/// </summary>
		public bool Enabled {
			get { return m_enabled; } set {
				// Changing Enabled in either direction cancels any pending show or hide.
				m_enabled = value; StopTimers();
			}
		}
		bool m_enabled = false;
	
		/// <summary>
		/// Constructor of the ToolTipProvider.
		/// </summary>
		/// <param name="gauge">The gauge for which this ToolTipProvider may provide tool tip infos.</param>
		public ToolTipProvider(BaseGauge gauge)
		{
			m_gauge = gauge;
			m_gauge.MouseMove += gauge_MouseMove;
			m_tipControl = new ToolTip();
			m_tipControl.Active = true;
			m_tipControl.ShowAlways = true;
			m_tipControl.AutomaticDelay = AssemblySettings.Current.ToolTipAutomaticDelay;

			m_justSetToolTip = false;
			m_toolTimer = new Timer();
			m_toolTimer.Tick += toolTimer_Tick;
			// The first tip appears one ReshowDelay after the mouse last moved.
			m_toolTimer.Interval = m_tipControl.ReshowDelay;
			m_toolTimer.Enabled = false;
			m_disableTimer = new Timer();
			m_disableTimer.Tick += disableTimer_Tick;
			// The shown tip is cleared after AutoPopDelay by setting an empty text.
			m_disableTimer.Interval = m_tipControl.AutoPopDelay;
			m_disableTimer.Enabled = false;

			m_gauge.MouseMove += gauge_MouseMove;
			// A destroyed handle is treated like leaving the control so no timer fires against a
			// gauge without a window.
			m_gauge.HandleDestroyed += gauge_MouseLeave;
			m_gauge.MouseLeave += gauge_MouseLeave;
		}

		#region IDisposable Members

		/// <summary>
		/// Dispose the tool tip.
		/// </summary>
		public void Dispose()
		{
			m_tipControl.Dispose (); 
			m_toolTimer.Dispose();
			m_disableTimer.Dispose();
		}

		#endregion

		void disableTimer_Tick(object sender, EventArgs e)
		{
			m_tipControl.SetToolTip(m_gauge, string.Empty);
			m_disableTimer.Enabled = false;
		}
		void toolTimer_Tick(object sender, EventArgs e)
		{
			// position:
			System.Drawing.Point p = Control.MousePosition;
			// Control.MousePosition is in screen coordinates; HitTest expects client coordinates
			// of the gauge.
			p = m_gauge.PointToClient(p);

			HitDetection.HitTestTargetStack hitStack = m_gauge.HitTest(p);
			HitDetection.IHitTestTarget hit = hitStack.TopMostNoneEmptyTarget;
			
			GetTipEventArgs tipArgs = new GetTipEventArgs(hitStack);
			m_gauge.OnGetTip(tipArgs);
			
			// text:
			string text = hit.DisplayedToolTip;
			// Setting the tool tip makes the control raise a MouseMove; this flag lets
			// gauge_MouseMove swallow that one event so the timers are not restarted by it.
			m_justSetToolTip = true;
			m_tipControl.SetToolTip(m_gauge, text);

			m_toolTimer.Enabled = false;
			m_disableTimer.Enabled = true;
		}
		/// <summary>
		/// Restarts the show delay on each real move, and hides any pending auto-pop while the
		/// mouse is moving.
		/// </summary>
		void gauge_MouseMove(object sender, MouseEventArgs e)
		{
			// the control raises this event when we set tool tips.

			// therefore execept fake calls only do somting in identical coordinates between two sent fake calls of this method.
			if(m_oldMouseMove.X == e.X && m_oldMouseMove.Y == e.Y)
				return;

			m_oldMouseMove = new System.Drawing.Point(e.X, e.Y);

			if(m_justSetToolTip)
			{
				m_justSetToolTip = false;
				return;
			}

			if(Enabled)
			{
				// Disabling then enabling restarts the countdown from the full interval instead of
				// letting an already running timer fire early.
				m_toolTimer.Enabled = false;
				m_toolTimer.Enabled = true;
				m_disableTimer.Enabled = false;
			}
		}
		void gauge_MouseLeave(object sender, EventArgs e)
		{
			StopTimers();
		}

		void StopTimers()
		{
			m_toolTimer.Enabled = false;
			m_disableTimer.Enabled = false;	// egal wenn gar nicht angegangen ist
		}
	}
}
