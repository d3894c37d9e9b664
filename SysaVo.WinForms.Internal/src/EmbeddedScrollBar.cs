using System;
using System.Drawing;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// The owner of an EmbeddedScrollBar, told when the user moves the bar.
	/// </summary>
	public interface IScrollBarContainer {
		void UpdateScrollPosition(EmbeddedScrollBar scrollBar);
	}

	/// <summary>
	/// A thin scroll bar that a control paints inside its own client area and feeds with its own
	/// mouse events (no window of its own). Positions run from 0 to the maximum given to
	/// Initialize; the thumb covers the visible share of the content.
	/// </summary>
	public class EmbeddedScrollBar {
		[Flags]
		public enum Flags {
			/// <summary>The bar scrolls and takes part in the owner's layout.</summary>
			Active = 0x0001,
			/// <summary>The bar closes (counts as inactive) while there is nothing to scroll.</summary>
			Closable = 0x0002
		}

		/// <summary>The smallest thumb length, so the thumb stays easy to grab.</summary>
		private const int MinThumb = 8;

		private readonly IScrollBarContainer container;
		private Flags flags;
		private bool visible = true;
		private int length;
		private double ratio;
		private int maxPosition;
		private int position;
		private Rectangle box;
		private bool tracking;
		private int trackOffset;
		private int trackStartPosition;

		public EmbeddedScrollBar(IScrollBarContainer container) {
			this.container = container;
		}

		/// <summary>
		/// Sets the track length in pixels, the visible share of the content (0 to 1) and the
		/// largest position. The position is kept within the new range.
		/// </summary>
		public void Initialize(int length, double ratio, int maxPosition, Flags flags) {
			this.length = length;
			this.ratio = Math.Max(0.0, Math.Min(1.0, ratio));
			this.maxPosition = Math.Max(0, maxPosition);
			this.flags = flags;
			position = Math.Max(0, Math.Min(position, this.maxPosition));
		}

		public bool Visible {
			get { return visible; }
			set { visible = value; }
		}

		public bool IsActive {
			get {
				if (!visible || (flags & Flags.Active) == 0)
					return false;
				return maxPosition > 0 || (flags & Flags.Closable) == 0;
			}
		}

		/// <summary>
		/// Where the bar was last painted, in the owner's client coordinates.
		/// </summary>
		public Rectangle Box {
			get { return box; }
		}

		/// <summary>
		/// A bar painted wider than tall scrolls horizontally.
		/// </summary>
		public bool Horizontal {
			get { return box.Width > box.Height; }
		}

		public int Position {
			get { return position; }
			set { position = value; }
		}

		/// <summary>
		/// Paints the track in the inside colour and the thumb in the dark colour into r, which
		/// becomes the bar's Box.
		/// </summary>
		public void Paint(IGraphicsEx gx, Color inside, Color dark, ref Rectangle r) {
			box = r;
			if (!IsActive)
				return;
			using (Brush back = new SolidBrush(inside))
				gx.PaintRectangle(back, null, r);
			using (Brush thumb = new SolidBrush(dark))
				gx.PaintRectangle(thumb, null, ThumbRect());
		}

		public bool IsTracking() {
			return tracking;
		}

		/// <summary>
		/// A press on the thumb starts dragging it; a press on the track beside it moves one page.
		/// Returns whether the press was on the bar.
		/// </summary>
		public bool OnMouseDown(int x, int y) {
			if (!IsActive || !box.Contains(x, y))
				return false;
			Rectangle thumb = ThumbRect();
			int at = Horizontal ? x : y;
			int thumbStart = Horizontal ? thumb.X : thumb.Y;
			int thumbEnd = Horizontal ? thumb.Right : thumb.Bottom;
			if (at >= thumbStart && at < thumbEnd) {
				tracking = true;
				trackOffset = at - thumbStart;
				trackStartPosition = position;
				return true;
			}
			int page = Math.Max(1, (int)Math.Round(maxPosition * ratio / Math.Max(1.0 - ratio, 0.01)));
			SetPosition(at < thumbStart ? position - page : position + page);
			return true;
		}

		/// <summary>
		/// While the thumb is dragged, moves the position with the pointer and returns true.
		/// </summary>
		public bool OnMouseMove(int x, int y) {
			if (!tracking)
				return false;
			int travel = TrackLength() - ThumbLength();
			int start = (Horizontal ? x - box.X : y - box.Y) - trackOffset;
			if (travel > 0)
				SetPosition((int)Math.Round((double)start * maxPosition / travel));
			return true;
		}

		/// <summary>
		/// Ends a drag; returns whether one was going on.
		/// </summary>
		public bool OnMouseUp() {
			if (!tracking)
				return false;
			tracking = false;
			return true;
		}

		/// <summary>
		/// Ends a drag and puts the position back where the drag started; returns whether a drag
		/// was going on.
		/// </summary>
		public bool CancelTrack() {
			if (!tracking)
				return false;
			tracking = false;
			SetPosition(trackStartPosition);
			return true;
		}

		private void SetPosition(int value) {
			value = Math.Max(0, Math.Min(value, maxPosition));
			if (value == position)
				return;
			position = value;
			if (container != null)
				container.UpdateScrollPosition(this);
		}

		private int TrackLength() {
			int boxLength = Horizontal ? box.Width : box.Height;
			return boxLength > 0 ? boxLength : length;
		}

		private int ThumbLength() {
			int track = TrackLength();
			return Math.Min(track, Math.Max(MinThumb, (int)(track * ratio)));
		}

		private Rectangle ThumbRect() {
			int track = TrackLength();
			int thumb = ThumbLength();
			int offset = maxPosition > 0 ? (int)((long)(track - thumb) * position / maxPosition) : 0;
			if (Horizontal)
				return new Rectangle(box.X + offset, box.Y + 1, thumb, box.Height - 2);
			return new Rectangle(box.X + 1, box.Y + offset, box.Width - 2, thumb);
		}
	}
}
