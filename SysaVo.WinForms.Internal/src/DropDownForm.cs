/*
 * A borderless popup form that fades in when shown, keeps itself inside the screen's working area,
 * and closes itself when the user moves away or clicks outside it. When the mouse leaves the
 * client area, a timer starts and mouse capture is taken back. Its tick closes the form unless a
 * nested InnerForm is open. Moving back over the form stops the timer and releases capture. A
 * click outside the client area closes the form, or is passed to the InnerForm when one is set.
 * The InnerForm's FormClosed event clears the link and refocuses this form, and moving this form
 * moves the InnerForm by the same offset.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;

namespace SysaVo.WinForms.Internal
{
	/// <summary>
	/// This class provides animation for a drop down window. Any form deriving from this class
	/// will show using a fading animation effect, available in Microsoft Windows 2000 and beyond.
	/// </summary>
	[ToolboxItem(false)]
	public class DropDownForm : Form
	{
		private const int animationTime = 250;
		/// <summary>
		/// Used as the timer interval in milliseconds; Stop in OnMouseMove followed by a later
		/// Start restarts the full wait.
		/// </summary>
		private const int timerInterval = 2000; // 2 seconds for waiting not using the mouse past of which the window is closed automatically

		private System.Windows.Forms.Timer timer;
		private DropDownForm innerForm;
		/// <summary>
		/// Set in OnClosing so that the deactivation raised while closing does not call Close a
		/// second time.
		/// </summary>
		private bool needToClose;
		private bool autoClose;
	
		protected bool AutoClose
		{
			get
			{
				return autoClose;
			}
			set
			{
				autoClose = value;
			}
		}

		public DropDownForm ()
		{
			// Derived forms can clear AutoClose so that leaving the form neither starts the timer
			// nor retakes capture.
			autoClose = true;
			InitializeComponent();
		}

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Portability", "CA1901:PInvokeDeclarationsShouldBePortable", MessageId="0")]
		[System.Runtime.InteropServices.DllImport("user32"), CLSCompliant(false)]
		public static extern int AnimateWindow(System.Runtime.InteropServices.HandleRef wnd, uint time, uint flags);

		private void AddEscapeHandlerRecursivelly (Control control)
		{
			AddEscapeHandler(control);
			// MouseLeave is raised by each control separately, so every child present when the
			// handle is created gets the handler.
			foreach (Control childControl in control.Controls)
				AddEscapeHandlerRecursivelly(childControl);
		}
		
		private void AddEscapeHandler (Control control)
		{
			control.MouseLeave += new EventHandler(OnControlMouseLeave);
		}
		
		private void AutoPlace ()
		{
			Screen screen = Screen.FromPoint(Location);
			Rectangle workingArea = screen.WorkingArea;
			if (!workingArea.Contains(this.Bounds))
				AdjustLocation(workingArea, this.Bounds);
		}
		
		private void AdjustLocation (Rectangle screenArea, Rectangle formArea)
		{
			Point point = this.Location;
			// Example: if the screen's right edge is 1920 and the form's right edge is 2000, X
			// moves left by 80. The left and top clamps come last, so they win when both edges
			// overflow.
			if (formArea.Right > screenArea.Right)
				point.X -= formArea.Right - screenArea.Right;
			if (formArea.Bottom > screenArea.Bottom)
				point.Y -= formArea.Bottom - screenArea.Bottom;
			if (formArea.Left < screenArea.Left)
				point.X = screenArea.Left;
			if (formArea.Top < screenArea.Top)
				point.Y = screenArea.Top;

			this.Location = point;
		}
		
		private void OnChildClosed (object sender, FormClosedEventArgs e)
		{
			// The field is cleared directly, not through the InnerForm setter, which would close
			// the form again.
			innerForm.FormClosed -= new FormClosedEventHandler(this.OnChildClosed);
			innerForm = null;
			Focus();
		}

		private void OnTimerTick (object sender, EventArgs e)
		{
			// The timer is not stopped here, so while a nested form is open it keeps ticking every
			// interval.
			if (HasDependantWindows)
				return;
			
			Close();
		}

		private void OnControlMouseLeave(object sender, EventArgs e)
		{
			// Forwarded first so a nested form can start its own timer, even when the pointer is
			// still inside this form.
			if (InnerForm != null)
				InnerForm.OnControlMouseLeave(sender, e);
			if (ClientRectangle.Contains(PointToClient(MousePosition)))
				return;
			if (AutoClose)
			{
				if (timer != null)
					timer.Start();
				// Retaking capture routes clicks outside the form to OnMouseDown, which closes it.
				Capture = CaptureProtected;
			}
		}
		
		protected virtual void SetLocation (Point newLocation)
		{
			if (Location != newLocation)
			{
				if (InnerForm != null)
					this.InnerForm.Location = new Point(this.InnerForm.Location.X + newLocation.X - this.Location.X, this.InnerForm.Location.Y + newLocation.Y - this.Location.Y);
				base.Location = newLocation;
				// AdjustLocation writes through Location, which re-enters this method. The repeat
				// stops once the location no longer changes.
				if (Visible)
					AutoPlace();
			}
		}

		protected override void OnMouseMove (MouseEventArgs e)
		{
			base.OnMouseMove (e);

			if (ClientRectangle.Contains(PointToClient(MousePosition)))
			{
				if (timer != null)
					timer.Stop();
				// Capture is released while over the form so its child controls receive normal
				// mouse input.
				Capture = false;
			}
		}

		protected override void OnMouseDown (MouseEventArgs e)
		{
			Capture = false;
			base.OnMouseDown (e);

			// While a nested form is open, only that form may close on an outside click.
			if (InnerForm != null)
			{
				InnerForm.OnMouseDown (e);
				return;
			}

			if (!Visible || ClientRectangle.Contains(PointToClient(MousePosition)))
				return;
        
			Close();
		}

		protected override void OnSizeChanged (EventArgs e)
		{
			base.OnSizeChanged (e);
		}
		
		protected override CreateParams CreateParams
		{
			get
			{
				const int CS_SAVEBITS		= 0x00000800;
				const int CFF_DROPSHADOW	= 0x00020000;
				const int WS_EX_NOACTIVATE	= 0x08000000;
				
				const uint WS_POPUP			= 0x80000000;
				const uint WS_CLIPCHILDREN	= 0x02000000;

				CreateParams createParams = base.CreateParams;
				// Together with ShowWithoutActivation, showing the popup does not take focus from
				// the window that opened it.
				createParams.ExStyle |= WS_EX_NOACTIVATE;
				if (!DesignMode)
					createParams.Style = unchecked((int)(WS_POPUP | WS_CLIPCHILDREN));
				createParams.ClassStyle |= CFF_DROPSHADOW | CS_SAVEBITS;
				// A zero parent makes the popup a top-level window that can extend beyond its
				// opener.
				createParams.Parent = IntPtr.Zero;
				return createParams;
			}
		}

		protected override void OnCreateControl ()
		{
			base.OnCreateControl ();
			AddEscapeHandlerRecursivelly(this);
		}

		protected override void OnDeactivate (EventArgs e)
		{
			if (!HasDependantWindows)
				if (!needToClose)
					Close();
		}

		protected override void OnClosing (System.ComponentModel.CancelEventArgs e)
		{
			base.OnClosing (e);
			needToClose = true;
		}

		protected override void OnClosed (EventArgs e)
		{
			base.OnClosed (e);

			if (timer != null)
			{
				timer.Tick -= new EventHandler(this.OnTimerTick);
				timer.Dispose();
			}
		}

		protected override bool ShowWithoutActivation
		{
			get
			{
				return true;
			}
		}

		protected override void SetVisibleCore (bool value)
		{
			if (value)
			{
				// Placement happens before the handle is created and before showing, so the fade
				// plays at the final position.
				AutoPlace();

				if (!IsHandleCreated)
					CreateHandle();

				Capture = CaptureProtected;
			}

			base.SetVisibleCore (value);
		}

		protected override void OnVisibleChanged (EventArgs e)
		{
			base.OnVisibleChanged (e);
			if (this.Visible)
			{
				if (!this.DesignMode)
					if (timer == null)
					{
						// Created once, on the first show outside the designer, and not started
						// here. It starts only on a mouse leave.
						timer = new System.Windows.Forms.Timer ();
						timer.Interval = timerInterval;
						timer.Tick += new EventHandler(OnTimerTick);
					}
				Animate(true);
			}
		}

		private void Animate (bool show)
		{
			try
			{
				// 0x00080000 requests a blend (fade), and 0x00010000 would hide rather than show.
				// If the call is denied by a SecurityException, or user32 has no AnimateWindow (as
				// under Mono), the window simply appears without the fade.
				AnimateWindow (new System.Runtime.InteropServices.HandleRef(this, this.Handle), animationTime, (uint)(0x00080000 | (show ? 0x00000000 : 0x00010000)));
			}
			catch (System.Security.SecurityException)
			{
			}
			catch (EntryPointNotFoundException)
			{
			}
			catch (DllNotFoundException)
			{
			}
		}

		protected virtual bool CaptureProtected
		{
			get {return true;}
		}

		/// <summary>
		/// Derived forms can override this to stay open while other windows depend on them.
		/// </summary>
		protected virtual bool HasDependantWindows
		{
			get {return InnerForm != null;}
		}

		/// <summary>
		/// Because 'new' hides Form.Location, only assignments through a DropDownForm reference go
		/// through SetLocation.
		/// </summary>
		new public Point Location
		{
			get {return base.Location;}
			set
			{
				this.SetLocation(value);
			}
		}

		public int ParentControlHeight
		{
			get {return parentControlHeight;}
			set {parentControlHeight = value;}
		}

		private int parentControlHeight;

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public DropDownForm InnerForm
		{
			get {return innerForm;}
			set
			{
				// The old form is unsubscribed before closing so its FormClosed does not clear the
				// new value. Assigning null closes the current form.
				if (innerForm != null)
				{
					innerForm.FormClosed -= new FormClosedEventHandler(this.OnChildClosed);
					innerForm.Close ();
				}
				innerForm = value;
				if (innerForm != null)
				{
					innerForm.FormClosed += new FormClosedEventHandler(this.OnChildClosed);
				}
			}
		}

		protected override void Dispose (bool disposing)
		{
			if (disposing)
				if (components != null)
					components.Dispose();

			base.Dispose (disposing);
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// DropDownForm
			// 
			this.ClientSize = new System.Drawing.Size(284, 262);
			this.ControlBox = false;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.Name = "DropDownForm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.ResumeLayout(false);

		}
		#endregion
	}
}
