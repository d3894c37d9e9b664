/*
 * Models one row of a category list: a caption, an image index, a tag and a set of state bits. It
 * sizes and paints itself through a CategoryPaint layout helper and maps a mouse point to the part
 * of the row that was hit. Paint caches the caption width and records the row's top, which
 * Location reports afterwards. Through IUIObject it supplies its command text, a reference string,
 * an editor link and a context menu, and it toggles its check state on command -1, notifying the
 * owning bar.
 */
using System;
using System.Drawing;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.CategBar.Internal;

namespace DravoTec.WinForms.CategBar
{
	/// <summary>
	/// Summary description for Item.
	/// </summary>
	public class CategoryItem: ICategoryObject, IUIObject
	{
		public enum Click
		{
			None,
			Icon,
			Text,
			Plus,
			Children,
			Check
		}

		[Flags]
		public enum Flags
		{
			Open		= 0x0001,
			Checked		= 0x0002,
			CheckBox	= 0x0004,
			Selected	= 0x0008,
			Selectable	= 0x0010,
			Selector	= 0x0020,
			OwnerDraw	= 0x0040, 
		}

		/// <summary>
		/// A new item starts with only Selectable set, so it is unchecked, closed and has no check
		/// box.
		/// </summary>
		public CategoryItem()
		{
			StateFlags = Flags.Selectable;
		}

		/// <summary>
		/// Binds the item to its owning list and parent node; CategoryItems uses this when it
		/// creates items.
		/// </summary>
		internal CategoryItem(CategoryList list, CategoryItem parent): this()
		{
			listRef = list;
			parentNode = parent;
		}

		public string Text
		{
			get
			{ return caption; }
			// Resetting textWidth to 0 makes the next Paint measure the new caption again.
			set
			{ caption = value; textWidth = 0; }
		}

		public int Picture
		{
			get
			{ return pictureIndex; }
			set
			{ pictureIndex = value; }
		}

		public object Tag
		{
			get
			{ return tagValue; }
			set
			{ tagValue = value; }
		}

		public bool Checked
		{
			get
			{ return (flagBits & Flags.Checked) != 0; }
			set
			{
				if(value) flagBits |= Flags.Checked;
				else flagBits &= ~Flags.Checked;
			}
		}

		public bool CheckBox
		{
			get
			{ return (flagBits & Flags.CheckBox) != 0; }
			set
			{
				if(value) flagBits |= Flags.CheckBox;
				else flagBits &= ~Flags.CheckBox;
			}
		}

		/// <summary>
		/// Forwards to the protected virtual, so a subclass override also answers interface
		/// callers.
		/// </summary>
		Size ICategoryObject.CalcMinSize(IGraphicsEx gx, Font font, string text)
		{
			return CalcMinSize(gx, font, text);
		}

		public ICategoryObject Parent
		{
			get
			{ return parentNode; }
		}

		public CategoryList List
		{
			get
			{ return listRef; }
		}

		public bool Selectable
		{
			get
			{ return (flagBits & Flags.Selectable) != 0; }
			set
			{
				if(value) flagBits |= Flags.Selectable;
				else flagBits &= ~Flags.Selectable;
			}
		}

		protected Flags StateFlags
		{
			get
			{ return flagBits; }
			set
			{ flagBits = value; }
		}

		protected Point Location
		{
			get
			{
				// X is always 0; Y is the top recorded by the last Paint, or 0 if the item was
				// never painted.
				return new Point(0, yPosition); 
			}
		}

		protected internal virtual void HandleClick(Point point, int itemLocation, Click click, CategoryPaint paint)
		{
		}

		protected internal virtual void Recalculate(CategoryPaint paint, bool force)
		{
		}

		/// <summary>
		/// Tests the icon, check box and text rectangles in that order. Each later rectangle's left
		/// edge is pulled back to the previous part's right edge, so a click in the gap counts as
		/// the later part. Example: icon right 20, check rect X 24 width 13, gives d = 4, X = 20,
		/// Width = 17.
		/// </summary>
		protected internal virtual 
			Click DetectMouse(Point point, Point itemPosition, CategoryPaint paint)
		{
			Rectangle rc;
			int right = -1;

			if(!paint.ImageSize.IsEmpty)
			{
				rc = paint.GetIconRect(itemPosition, this);
				// Rectangle.Contains excludes the bottom edge, so one extra pixel lets the icon's
				// last row register.
				rc.Height++;
				if(rc.Contains(point)) return Click.Icon;
				right = rc.Right;
			}
			if((flagBits & Flags.CheckBox) != 0)
			{
				rc = paint.GetCheckRect(itemPosition, this);
				if(right != -1)
				{
					int d = rc.X - right;
					rc.X -= d;
					rc.Width += d;
				}
				if(rc.Contains(point)) return Click.Check;
				right = rc.Right;
			}
			else
				right = -1;
			// Without a check box, right was reset to -1 above, so the text rectangle is never
			// stretched back to the icon.
			rc = paint.GetTextRect(itemPosition, this);
			if(right != -1)
			{
				int d = rc.X - right;
				rc.X -= d;
				rc.Width += d;
			}
			if(rc.Contains(point)) return Click.Text;
			return Click.None;
		}

		/// <summary>
		/// Caption size plus 13 pixels for a check box and 20 for an image. Example: text 50x13
		/// with both gives 83x13.
		/// </summary>
		protected virtual Size CalcMinSize(IGraphicsEx gx, Font font, string text)
		{
			SizeF size = gx.MeasureString(text, font);
			Size real = size.ToSize();
			if((flagBits & Flags.CheckBox) != 0) real.Width += 13;
			if(pictureIndex != -1) real.Width += 20;
			return real;
		}

		/// <summary>
		/// Every row is one fixed RowHeight, whatever the index or force flag.
		/// </summary>
		protected internal virtual int GetHeight(CategoryPaint paint, int nItem, bool bForce)
		{
			return paint.RowHeight;
		}

		protected internal virtual int Paint(IGraphicsEx gx, Point pt, int nItem, bool link, 
			CategoryPaint catPaint, ColorButton clrButton, CategoryPaint.PaintFlags paintFlags)
		{
			HiliteFlags hilite;
			CommandStates cmds;
			Rectangle textRect;
		
			// Stored so that Location can report where the row was last drawn.
			yPosition = pt.Y;
			// A zero width means the caption was never measured or Text has changed since.
			if(textWidth == 0)
			{
				SizeF size;
				Size real;

				size = gx.MeasureString(caption, catPaint.ItemFont);
				real = size.ToSize();
				textWidth = real.Width;
			}

			hilite = 0;
			// HiliteOn takes precedence when both highlight flags are set.
			if((paintFlags & CategoryPaint.PaintFlags.HiliteOn) != 0)
				hilite |= HiliteFlags.Standard;
			else if((paintFlags & CategoryPaint.PaintFlags.HiliteOff) != 0)
				hilite |= HiliteFlags.Off;

			cmds = 0;
			if((flagBits & Flags.Selected) != 0)
				cmds |= CommandStates.Selected;
			if((flagBits & Flags.Selector) != 0)
				cmds |= CommandStates.Focus;

			// In full-row mode the highlight or selection is drawn once across the whole row.
			// Hilite and Selected are then cleared, so the icon is not drawn highlighted again.
			// The Text flag is forced so the caption is redrawn over the new background.
			if((hilite != 0 || (cmds & CommandStates.Selected) != 0)
				&& (catPaint.StateBits & CategoryPaint.Flags.FullRow) != 0)
			{
				Rectangle rowRect = catPaint.PaintBounds;
				rowRect.Y = pt.Y;
				// The row background is inset 2 pixels on each side and stops short of the item
				// gap.
				rowRect.Height = catPaint.RowHeight - catPaint.ItemGap - 1;
				rowRect.X += 2;
				rowRect.Width -= 4;
				catPaint.UiPainter.PaintImage(gx, -1, hilite, cmds, ref rowRect,
					ref catPaint.CommandPaintState);
				hilite = 0;
				cmds &= ~CommandStates.Selected;
				paintFlags |= CategoryPaint.PaintFlags.Text;
			}

			textRect = catPaint.GetTextRect(pt, this);
			if((paintFlags & CategoryPaint.PaintFlags.Text) != 0)
			{
				Brush brush;

				if((paintFlags & CategoryPaint.PaintFlags.EraseText) != 0)
					gx.FillRectangle(catPaint.BackBrush, textRect);
				// A link colour gets a brush made for this call; the shared TextBrush is used
				// otherwise.
				if(link && (catPaint.StateBits & CategoryPaint.Flags.LinkText) != 0)
					brush = new SolidBrush(catPaint.LinkColor);
				else
					brush = catPaint.TextBrush;

				gx.DrawString(caption, catPaint.ItemFont, brush, 
					textRect.X, textRect.Y, CategoryPaint.TextFormat);
				// Disposes only the brush made here, never the shared TextBrush.
				if(link && brush != catPaint.TextBrush) brush.Dispose();
			}

			if((paintFlags & CategoryPaint.PaintFlags.Icon) != 0 && catPaint.UiPainter != null)
			{
				Rectangle iconRect = catPaint.GetIconRect(pt, this);
				// Owner-drawn items get a frame painted with image index -1, and the bar's
				// SendPaint then draws the content into the icon rectangle.
				if((flagBits & Flags.OwnerDraw) != 0)
				{
					catPaint.UiPainter.PaintImage(gx, -1, hilite, cmds, ref iconRect, ref catPaint.CommandPaintState);
					this.listRef.categoryBar.SendPaint(gx, iconRect, this, catPaint);
				}
				else if(pictureIndex != -1)
					catPaint.UiPainter.PaintImage(gx, pictureIndex, hilite, cmds, ref iconRect, ref catPaint.CommandPaintState);
			}

			if((flagBits & Flags.CheckBox) != 0)
			{
				Rectangle chRect = catPaint.GetCheckRect(pt, this);
				gx.CurrentObject = this;
				gx.FillRectangle(Brushes.White, chRect);  
				gx.CurrentObject = null;
				gx.DrawRectangle(catPaint.BorderPen, chRect.Left,
					chRect.Top, chRect.Width, chRect.Height);

				if((flagBits & Flags.Checked) != 0)
				{
					// Centres the 7-pixel check bitmap, offset by 1. Example: a 13-pixel box gives
					// (13-7)/2+1 = 4.
					int cx = chRect.Left + (chRect.Width-7)/2 + 1;
					int cy = chRect.Top + (chRect.Height-7)/2 + 1; 
					gx.DrawImage(CategoryList.CheckBitmap, cx, cy);  
				}
			}
			// The caller advances the next row's Y by this value.
			return catPaint.RowHeight;
		}

		/// <summary>
		/// Lets subclasses ask the owning list to recalculate without direct access to it.
		/// </summary>
		protected void RecalcList(bool full, bool update, bool force)
		{
			listRef.Recalculate(full, update, force);
		}

		protected DetectInfo DetectList(Point pt, CategoryItems list, int top, 
			CategoryPaint paint)
		{
			DetectInfo info = new DetectInfo();

			// HitTestDetailed fills the location and click parts through out parameters; its
			// return value says whether anything was hit.
			info.detected = listRef.HitTestDetailed(pt.X, pt.Y, list, top, paint, out info.location, out info.click);
			return info;
		}

		protected void RecalcPaint(CategoryPaint paint, bool smallImages, bool force)
		{
			paint.Recalculate(listRef.GetIconPaint(smallImages), listRef.Font, force);
		}

		protected CategoryPaint.PaintFlags ListPaintFlags
		{
			get
			{ return listRef.PaintState.CurrentPaintFlags; }
			set
			{
				// Changing the list-wide paint flags triggers a full recalculation without an
				// update.
				listRef.PaintState.CurrentPaintFlags = value;
				listRef.Recalculate(true, false, false);
			}
		}

		protected CategoryPaint.Flags StatePaintFlags
		{
			get
			{ return listRef.PaintState.StateBits; }
			set
			{ listRef.PaintState.StateBits = value; }
		}

		int IUIObject.GetCommandMenu()
		{
			return -1;
		}

		void IUIObject.OnCommandEvent(object sender, CommandsEventArgs e, ref bool handled)
		{
			// Command -1 is the check toggle. It flips Checked, reports a Check event to the bar
			// and marks the command handled. Any other ID is left unhandled.
			if(e.nID == -1)
			{
				Checked = !Checked;
				this.listRef.categoryBar.SendClick(this.listRef.Category, this, CategoryEvent.Check, 0, 0);
				handled = true;
			}
		}

		string IUIObject.GetString(UIString s)
		{
			switch (s)
			{
			case UIString.Command:
				return caption;
			case UIString.Reference:
				// The reference is "I," followed by the item's index in the list's Items
				// collection.
				return "I,"+this.listRef.Items.IndexOf(this).ToString();
			default:
				return null;
			}
		}

		object IUIObject.GetValue(UIValue s)
		{
			switch (s)
			{
			case UIValue.Editor:
				// A new Link is built on every call, bound to this item and the bar's LinkHost,
				// with postback enabled.
				Link link = new Link();
				link.Init(this, listRef.categoryBar.LinkHost, true);
				link.PostBack = true;
				return link;
			case UIValue.ContextMenu:
				return listRef.categoryBar.OwnerExtension;
			}
			return null;
		}

		bool IUIObject.MouseTrack(int nHit, int nItem)
		{
			return false;
		}

		object IHitTestElement.ContextData
		{
			get { return null; }
		}

		HitType IHitTestElement.HitType
		{
			get { return HitType.Category; }
		}

		/// <summary>
		/// An index of -1 means no image, both in sizing and in painting.
		/// </summary>
		internal int pictureIndex;
		internal string caption;
		internal object tagValue;
		internal CategoryItem parentNode; // parent
		internal CategoryList  listRef; // list
		/// <summary>
		/// Zero means the caption width must be measured on the next Paint.
		/// </summary>
		internal int textWidth;
		internal Flags flagBits;
		internal int yPosition;
	}
}
