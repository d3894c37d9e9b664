/*
 * Shows the selected command's image inside a combo-style frame. A mouse press toggles a drop-down
 * that the command collection opens below the control. Its selection callback stores the chosen
 * ID, repaints and raises SelectionChangeCommitted. Gaining or losing focus repaints at once, so
 * the highlight follows focus.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Combo-like control that paints the image of the selected command.
	/// </summary>
	public sealed class CommandComboImage : Control {
		private ICommandCollection _cmds;
		private ICommand _cmd;
		private int _nCmd;
		/// <summary>
		/// Whether the drop-down counts as open: each mouse press flips it and a selection clears
		/// it.
		/// </summary>
		private bool _bDrop;
		/// <summary>
		/// The selected ID, passed to the painter and exposed as SelectedIndex; it stays -1 until a
		/// selection arrives.
		/// </summary>
		private int _nID;
		private int _nParam;

		public CommandComboImage(ICommandCollection cmds, int nCmd, int nParam) {
			_cmds = cmds;
			_cmd = cmds.GetCommandFromIndex(nCmd);
			_nCmd = nCmd;
			_nID = -1;
			_nParam = nParam;
		}

		private void DrawImage(Graphics g) {
			Rectangle r = ClientRectangle;
			Rectangle rListSel = ComboPainter.DrawComboFrame(g, r, Enabled);

			HiliteFlags flags;
			if (Focused) {
				flags = HiliteFlags.On;
			} else {
				flags = HiliteFlags.Off;
			}

			CommandPaint args = new CommandPaint();
			args.brushBack = (Enabled ? SystemBrushes.Window : SystemBrushes.Control);

			// Shrinks the list area inside the frame before the command image is painted into it.
			rListSel.Width -= 1;
			rListSel.Inflate(-1, -1);

			IGraphicsEx gx = new GraphicsEx(g);
			_cmds.Painter.Paint(_cmds, gx, ref rListSel,
				CommandPaintFlags.NoSelector | CommandPaintFlags.NoListSel | CommandPaintFlags.ComboEdit | CommandPaintFlags.Combo,
				_cmd, flags, ref args, _nID, _nParam, null);
		}

		protected override void OnPaint(PaintEventArgs e) {
			DrawImage(e.Graphics);
		}

		/// <summary>
		/// Runs when the drop-down reports a pick, so the new ID is drawn before listeners are
		/// told.
		/// </summary>
		private void OnSelected(object sender, CommandsEventArgs e) {
			_nID = e.nID;
			_bDrop = false;
			Refresh();

			OnSelectionChangeCommitted(EventArgs.Empty);
		}

		protected override void OnMouseDown(MouseEventArgs e) {
			// toggle
			_bDrop = !_bDrop;

			if (_bDrop) {
				try {
					Focus();
				} catch (System.Security.SecurityException) {
					// ignore failed setting focus
				}

				// Opens the list just below the control's bottom edge, with OnSelected as the
				// callback for the pick.
				_cmds.PushCommand(this, _nCmd, _cmd, new Point(0, ClientSize.Height), ClientRectangle,
					new CommandEventHandler(OnSelected), 0, null, null);
			}
		}

		/// <summary>
		/// Paints outside a paint event, so the focus highlight changes without waiting for an
		/// invalidation.
		/// </summary>
		private void Redraw() {
			Graphics g = CreateGraphics();
			DrawImage(g);
			g.Dispose();
		}

		protected override void OnLostFocus(EventArgs evArgs) {
			Redraw();
		}

		protected override void OnGotFocus(EventArgs evArgs) {
			Redraw();
		}

		#region Properties

		[Browsable(false)]
		public int SelectedIndex {
			get { return _nID; }
		}

		[Browsable(false)]
		public int Param {
			get { return _nParam; }
		}

		#endregion


		#region Events

		public event EventHandler SelectionChangeCommitted;

		private void OnSelectionChangeCommitted(EventArgs evArgs) {
			if (SelectionChangeCommitted != null)
				SelectionChangeCommitted(this, evArgs);
		}

		#endregion
	}
}
