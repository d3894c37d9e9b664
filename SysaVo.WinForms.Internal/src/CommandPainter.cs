using System;
using System.Drawing;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Measures and draws command entries for menus, combo boxes and pickers. An entry is laid out
	/// left to right as check column, image, text.
	/// </summary>
	public class CommandPainter {
		/// <summary>Space in pixels around an entry's content.</summary>
		private const int Margin = 2;
		/// <summary>Space in pixels between the columns of an entry.</summary>
		private const int Gap = 4;

		private Font font;
		private Size checkSize;
		private ImageList images;

		/// <summary>
		/// The images that ICommand.ImageIndex refers to; null draws no images.
		/// </summary>
		public ImageList Images {
			get { return images; }
			set { images = value; }
		}

		/// <summary>
		/// Reads the menu font and check mark size from the system; they are read once, and again
		/// when forced, as before a menu is built. style is the style of the command whose menu
		/// is built; these metrics are the same for every style.
		/// </summary>
		public void SyncSystem(bool force, CommandStyles style) {
			if (force || font == null) {
				font = SystemInformation.MenuFont;
				checkSize = SystemInformation.MenuCheckSize;
			}
		}

		public void OnMeasureItem(ICommandCollection cmds, MeasureItemCmdEventArgs e, CommandPaintFlags flags, ICommand cmd, int nCmd) {
			SyncSystem(false, 0);
			Font f = e.Font != null ? e.Font : font;
			Size imageSize = GetImageSize(flags);
			// Image cells hold the image only, so all cells of a grid have one size.
			if ((flags & CommandPaintFlags.MenuFixes) != 0) {
				e.ItemWidth = imageSize.Width + 2 * (Margin + 1);
				e.ItemHeight = imageSize.Height + 2 * (Margin + 1);
				return;
			}
			int width = Margin + LeadWidth(flags, imageSize);
			int height = Math.Max(f.Height, imageSize.Height);
			if ((flags & CommandPaintFlags.NoCheck) == 0)
				height = Math.Max(height, checkSize.Height);
			string text = GetText(cmd, flags);
			if (!string.IsNullOrEmpty(text))
				width += TextRenderer.MeasureText(e.Graphics, text, f).Width + Gap;
			e.ItemWidth = width + Margin;
			e.ItemHeight = height + 2 * Margin;
		}

		public void OnDrawItem(ICommandCollection cmds, DrawItemCmdEventArgs e, CommandPaintFlags flags, ICommand cmd, int nCmd) {
			SyncSystem(false, 0);
			Graphics g = e.Graphics;
			Rectangle r = e.Bounds;
			// A combo box leaves its background to the owner-drawn item.
			if ((flags & CommandPaintFlags.Combo) != 0)
				g.FillRectangle(SystemBrushes.Window, r);
			bool selected = (e.State & DrawItemCmdState.Selected) != 0;
			bool hilite = (e.State & DrawItemCmdState.Highlighted) != 0
				|| (selected && (flags & CommandPaintFlags.NoListSel) == 0);
			if (hilite)
				DrawHilite(g, r);
			if (selected && (flags & CommandPaintFlags.NoSelector) == 0)
				DrawSelector(g, r);
			DrawContent(g, r, flags, cmd, e.Font != null ? e.Font : font, Gap, null);
		}

		/// <summary>
		/// Paints a command into a rectangle, for controls that show one command (such as the
		/// chosen image of a picker). nID is the ID of the command to show; -1 shows cmd. text,
		/// when not null, replaces the command's text.
		/// </summary>
		public void Paint(ICommandCollection cmds, IGraphicsEx gx, ref Rectangle rc, CommandPaintFlags flags, ICommand cmd,
			HiliteFlags hilite, ref CommandPaint cp, int nID, int nParam, string text) {
			SyncSystem(false, 0);
			Graphics g = gx.Graphics;
			if (cp.brushBack != null)
				g.FillRectangle(cp.brushBack, rc);
			if ((hilite & (HiliteFlags.Standard | HiliteFlags.On)) != 0)
				DrawHilite(g, rc);
			ICommand shown = cmd;
			if (nID != -1) {
				ICommand found = cmds.GetCommandFromIndex(cmds.GetCommandIndexFromID(nID));
				if (found != null)
					shown = found;
			}
			// Without a text column the image is centred, as on a picker button.
			if ((flags & CommandPaintFlags.Text) == 0 && text == null) {
				Image image = GetImage(shown, flags);
				if (image != null)
					DrawImage(g, image, rc.X + (rc.Width - image.Width) / 2, rc.Y + (rc.Height - image.Height) / 2, shown.Enabled);
				return;
			}
			DrawContent(g, rc, flags | CommandPaintFlags.NoCheck, shown, font, cp.imageGap > 0 ? cp.imageGap : Gap, text);
		}

		private void DrawContent(Graphics g, Rectangle r, CommandPaintFlags flags, ICommand cmd, Font f, int gap, string text) {
			if (cmd == null)
				return;
			Size imageSize = GetImageSize(flags);
			int x = r.X + Margin;
			if ((flags & CommandPaintFlags.NoCheck) == 0) {
				if (cmd.Checked) {
					Rectangle rCheck = new Rectangle(x, r.Y + (r.Height - checkSize.Height) / 2, checkSize.Width, checkSize.Height);
					ControlPaint.DrawMenuGlyph(g, rCheck, MenuGlyph.Checkmark, cmd.Enabled ? SystemColors.MenuText : SystemColors.GrayText, Color.Transparent);
				}
				x += checkSize.Width + Gap;
			}
			if ((flags & CommandPaintFlags.IndentText) != 0)
				x += checkSize.Width;
			Image image = GetImage(cmd, flags);
			if ((flags & CommandPaintFlags.MenuFixes) != 0) {
				// An image cell: the image is centred and there is no text.
				if (image != null)
					DrawImage(g, image, r.X + (r.Width - image.Width) / 2, r.Y + (r.Height - image.Height) / 2, cmd.Enabled);
				return;
			}
			if (!imageSize.IsEmpty) {
				if (image != null)
					DrawImage(g, image, x, r.Y + (r.Height - image.Height) / 2, cmd.Enabled);
				x += imageSize.Width + gap;
			}
			if (text == null)
				text = GetText(cmd, flags);
			if (string.IsNullOrEmpty(text))
				return;
			Rectangle rText = new Rectangle(x, r.Y, Math.Max(0, r.Right - x - Margin), r.Height);
			TextRenderer.DrawText(g, text, f, rText, cmd.Enabled ? SystemColors.MenuText : SystemColors.GrayText,
				TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis);
		}

		/// <summary>
		/// Width of the check and image columns and of the text indent.
		/// </summary>
		private int LeadWidth(CommandPaintFlags flags, Size imageSize) {
			int width = 0;
			if ((flags & CommandPaintFlags.NoCheck) == 0)
				width += checkSize.Width + Gap;
			if ((flags & CommandPaintFlags.IndentText) != 0)
				width += checkSize.Width;
			if (!imageSize.IsEmpty)
				width += imageSize.Width + Gap;
			return width;
		}

		private Size GetImageSize(CommandPaintFlags flags) {
			if ((flags & CommandPaintFlags.NoImage) != 0 || images == null)
				return Size.Empty;
			return images.ImageSize;
		}

		private Image GetImage(ICommand cmd, CommandPaintFlags flags) {
			if (cmd == null || (flags & CommandPaintFlags.NoImage) != 0 || images == null)
				return null;
			int index = cmd.ImageIndex;
			if (index < 0 || index >= images.Images.Count)
				return null;
			return images.Images[index];
		}

		/// <summary>
		/// The entry text: none without the Text flag, the command's text, or its alternate text
		/// when it has no text of its own.
		/// </summary>
		private static string GetText(ICommand cmd, CommandPaintFlags flags) {
			if (cmd == null || (flags & CommandPaintFlags.Text) == 0)
				return null;
			return string.IsNullOrEmpty(cmd.Text) ? cmd.AlternateText : cmd.Text;
		}

		private static void DrawImage(Graphics g, Image image, int x, int y, bool enabled) {
			if (enabled)
				g.DrawImage(image, x, y, image.Width, image.Height);
			else
				ControlPaint.DrawImageDisabled(g, image, x, y, SystemColors.Menu);
		}

		private static void DrawHilite(Graphics g, Rectangle r) {
			using (Brush brush = new SolidBrush(MenuColors.MenuBackHighlighted))
				g.FillRectangle(brush, r);
			using (Pen pen = new Pen(MenuColors.MenuBorderHighlighted))
				g.DrawRectangle(pen, r.X, r.Y, r.Width - 1, r.Height - 1);
		}

		/// <summary>
		/// The frame around the selected entry of an image grid.
		/// </summary>
		private static void DrawSelector(Graphics g, Rectangle r) {
			using (Pen pen = new Pen(MenuColors.MenuBorderSelected))
				g.DrawRectangle(pen, r.X + 1, r.Y + 1, r.Width - 3, r.Height - 3);
		}
	}
}
