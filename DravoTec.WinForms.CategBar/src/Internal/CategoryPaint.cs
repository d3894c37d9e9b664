namespace DravoTec.WinForms.CategBar.Internal
{
	using System;
	using System.Drawing;
	using System.Runtime.InteropServices;
	using System.Windows.Forms;
	using SysaVo.WinForms.Internal;

	/// <summary>
	/// Paint class for <see cref="T:Category"></see>
	/// </summary>
	[ComVisible(false)]
	public sealed class CategoryPaint
	{
		#region Constructors

		/// <summary>
		/// Starts dirty with all paint parts (text, icon, children) enabled, so NeedsRecalc is true
		/// until Recalculate has run once.
		/// </summary>
		public CategoryPaint(CategoryList list, CategoryListMode mode)
		{
			this.OwnerList = list;
			this.Mode = mode;
			this.StateBits |= CategoryPaint.Flags.Dirty;
			this.CurrentPaintFlags = CategoryPaint.PaintFlags.Full;
			this.CheckColor = SystemColors.ControlDark;
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets the height of the font.
		/// </summary>
		/// <value>The height of the font.</value>
		public int FontHeight
		{
			get
			{
				return this.LineHeight;
			}
		}

		/// <summary>
		/// Gets the size of the image.
		/// </summary>
		/// <value>The size of the image.</value>
		public Size SizeImage
		{
			get
			{
				return this.ImageSize;
			}
		}

		/// <summary>
		/// Gets or sets the size of the extra image.
		/// </summary>
		/// <value>The size of the extra image.</value>
		public Size SizeImageExtra
		{
			get
			{
				return this.sizeImageExtra;
			}
			set
			{
				this.sizeImageExtra = value;
			}
		}

		/// <summary>
		/// Gets the height of the item.
		/// </summary>
		/// <value>The height of the item.</value>
		public int ItemHeight
		{
			get
			{
				return this.RowHeight;
			}
		}

		/// <summary>
		/// Gets or sets the inter gap.
		/// </summary>
		/// <value>The inter gap.</value>
		public int InterGap
		{
			get
			{
				return this.ItemGap;
			}
			set
			{
				this.ItemGap = value;
			}
		}

		/// <summary>
		/// Gets or sets the color of the link.
		/// </summary>
		/// <value>The color of the link.</value>
		public Color ColorLink
		{
			get
			{
				return this.LinkColor;
			}
			set
			{
				this.LinkColor = value;
			}
		}

		/// <summary>
		/// Gets or sets the color of the back.
		/// </summary>
		/// <value>The color of the back.</value>
		public Color ColorBack
		{
			get
			{
				return this.BackgroundColor;
			}
			set
			{
				this.BackgroundColor = value;
			}
		}

		/// <summary>
		/// Gets or sets the paint rectangle.
		/// </summary>
		/// <value>The paint rectangle.</value>
		public Rectangle Rectangle
		{
			get
			{
				return this.ItemRect;
			}
			set
			{
				this.ItemRect = value;
			}
		}

		/// <summary>
		/// Gets or sets the state flags.
		/// </summary>
		/// <value>The state flags.</value>
		public CategoryPaint.Flags StateFlags
		{
			get
			{
				return this.StateBits;
			}
			set
			{
				this.StateBits = value;
			}
		}

		/// <summary>
		/// Gets or sets the mode.
		/// </summary>
		/// <value>The mode.</value>
		public CategoryListMode Mode
		{
			get
			{
				return this.CurrentMode;
			}
			set
			{
				this.CurrentMode = value;
				// Clears only the low four layout bits before adding the new mode's bits, so state
				// bits such as Dirty, Selected or MultiHeight survive a mode change.
				this.StateBits &= ~CategoryPaint.Flags.ModeMask;
				this.StateBits |= this.ModeToFlags(value);

				// Resets ItemGap and ImageGap on every mode change, so any custom values set
				// earlier are overwritten.
				switch (this.CurrentMode)
				{
					case CategoryListMode.IconView:
						this.ItemGap = 4;
						// In icon view the image gap is -1; this value is passed to
						// UiPainter.CalcSize in Recalculate to choose the icon size.
						this.imageGap = -1;
						break;

					case CategoryListMode.ListView:
						this.ItemGap = 0;
						this.imageGap = 0;
						break;
				}
			}
		}

		/// <summary>
		/// Gets or sets the interface painter.
		/// </summary>
		/// <value>The interface painter.</value>
		public IUIPaint InterfacePainter
		{
			get
			{
				return this.UiPainter;
			}
			set
			{
				this.UiPainter = value;
			}
		}

		/// <summary>
		/// Gets the font.
		/// </summary>
		/// <value>The font.</value>
		public Font Font
		{
			get
			{
				return this.ItemFont;
			}
		}

		/// <summary>
		/// Gets or sets the painter.
		/// </summary>
		/// <value>The painter.</value>
		public ICategoryBarPainter Painter
		{
			get
			{
				return this.CategoryPainter;
			}
			set
			{
				this.CategoryPainter = value;
			}
		}

		/// <summary>
		/// Gets or sets the list of <see cref="CategoryItem"></see> items.
		/// </summary>
		public CategoryList List
		{
			get
			{
				return this.OwnerList;
			}
			set
			{
				this.OwnerList = value;
			}
		}

		/// <summary>
		/// Gets or sets the image gap.
		/// </summary>
		/// <value>The image gap.</value>
		public int ImageGap
		{
			get
			{
				return this.imageGap;
			}
			set
			{
				this.imageGap = value;
			}
		}

		/// <summary>
		/// Gets or sets the color check.
		/// </summary>
		/// <value>The color check.</value>
		public Color ColorCheck
		{
			get
			{
				return this.CheckColor;
			}
			set
			{
				this.CheckColor = value;
			}
		}

		#endregion

		#region Methods

		/// <summary>
		/// Called when [paint begin].
		/// </summary>
		/// <param name="gx">The <see cref="IGraphicsEx"></see> instance.</param>
		/// <param name="list">The list to paint.</param>
		/// <param name="rClip">The clip region.</param>
		public void BeginPaint(IGraphicsEx gx, CategoryList list, Rectangle rClip)
		{
			this.OwnerList = list;
			// Every brush, pen and region made here is disposed in EndPaint, so each BeginPaint
			// must be paired with exactly one EndPaint.
			this.CommandPaintState = new CommandPaint();
			this.CommandPaintState.brushBack = new SolidBrush(this.OwnerList.BackColor);
			this.CommandPaintState.imageGap = this.imageGap;

			this.ItemFont = this.OwnerList.Font;
			this.TextBrush = new SolidBrush(Color.Black);

			this.CategoryPainter = this.OwnerList.CategoryBar.Painter;
			this.BackBrush = new SolidBrush(this.OwnerList.BackColor);
			this.BorderPen = new Pen(this.CheckColor, 1.0f);
			if (rClip.IsEmpty)
				this.regionClip = null;
			else
			{
				// Computes and updates to include the borders.
				rClip.Width++;
				rClip.Height++;
				this.regionClip = new Region(rClip);
				// The previous clip is saved only when a clip region is set; EndPaint restores it
				// under the same condition.
				this.savedRegionClip = gx.Clip;
				gx.Clip = this.regionClip;
			}
		}

		/// <summary>
		/// Called when [paint ends].
		/// </summary>
		/// <param name="gx">The <see cref="SysaVo.WinForms.Internal.IGraphicsEx">Graphics</see> instance.</param>
		public void EndPaint(IGraphicsEx gx)
		{
			// These are created unconditionally in BeginPaint, so calling EndPaint without
			// BeginPaint throws.
			CommandPaintState.Dispose();
			TextBrush.Dispose();
			BorderPen.Dispose();

			if (BackBrush != null)
				BackBrush.Dispose();

			// Finish up
			if (regionClip != null)
			{
				gx.Clip = this.savedRegionClip;
				regionClip.Dispose();
			}
		}

		/// <summary>
		/// Converts the mode to flags.
		/// </summary>
		/// <param name="mode">The mode.</param>
		/// <returns>Converts the list mode to drawing flags.</returns>
		public CategoryPaint.Flags ModeToFlags(CategoryListMode mode)
		{
			// Indexes the static table by the enum value: ListView (0) gives ImgSmall, IconView
			// (1) gives centred text and image with text below the image. A mode outside these two
			// throws.
			return CategoryPaint.modeFlags[(int)mode];
		}


		/// <summary>
		/// Recalculates the layout metrics.
		/// </summary>
		/// <param name="uiPaint">The IUIPaint.</param>
		/// <param name="font">The font instance.</param>
		/// <param name="force">if set to <c>true</c> [force].</param>
		public void Recalculate(IUIPaint uiPaint, Font font, bool force)
		{
			this.UiPainter = uiPaint;

			IGraphicsEx gxTemp;
			if (OwnerList != null && OwnerList.categoryBar != null)
				gxTemp = OwnerList.categoryBar.CreateGraphicsExt(null);
			else
			{
				if (force == false)
					return;

				// A temporary Label supplies a screen Graphics for measuring fonts when there is
				// no category bar to provide one.
				System.Windows.Forms.Label c = new Label();
				Graphics cdc = c.CreateGraphics();
				gxTemp = new GraphicsEx(cdc);
				c.Dispose();
			}

			// Adds two pixels of padding to the font height; for example, a 13.8 px font becomes
			// 13 + 2 = 15.
			this.LineHeight = (int)font.GetHeight(gxTemp.Graphics) + 2;
			((IDisposable)gxTemp).Dispose();

			if (UiPainter != null && (this.CurrentPaintFlags & PaintFlags.Icon) != 0)
				this.ImageSize = this.UiPainter.CalcSize(this.imageGap);
			else
				this.ImageSize = new Size(0, 0);

			// Forces the image to be square, using its height; an image of 20x16 is treated as
			// 16x16.
			this.ImageSize.Width = this.ImageSize.Height;

			this.rectImage = new Point(0, 0);
			if ((this.StateBits & Flags.ImgCenterX) != 0)
			{
				// Centres the icon and then moves it left by half the extra image width; for
				// example, a row 100 wide, an icon 32 wide and extra width 10 give (100-32)/2 - 5
				// = 29.
				this.rectImage.X = (ItemRect.Width - this.ImageSize.Width) / 2;
				this.rectImage.X -= this.sizeImageExtra.Width / 2;
			}
			else
			{
				this.rectImage.X = 2;
			}

			if ((this.StateBits & Flags.TextImgY) != 0)
			{
				this.rectImage.Y = 1;
				// Text sits under the icon, so the row holds both plus 2 px: a line of 15 and an
				// icon of 32 give a row of 49.
				this.RowHeight = this.LineHeight + this.ImageSize.Height + 2;
			}
			else if (this.LineHeight > this.ImageSize.Height)
			{
				// A shorter icon is centred vertically within the text line; for example,
				// (15-12)/2 = 1.
				this.rectImage.Y = (this.LineHeight - this.ImageSize.Height) / 2;
				this.RowHeight = this.LineHeight;
			}
			else
			{
				this.RowHeight = this.ImageSize.Height;
				this.rectImage.Y = 0;
			}

			this.rectText = new Point(0, 0);
			if ((this.StateBits & Flags.TextCenterX) != 0)
			{
				// multiplier is 1 for centred text, so GetTextRect shifts the text left by half
				// its width; it is 0 for left-aligned text.
				this.multiplier = 1;
				this.rectText.X = ItemRect.Width / 2;
			}
			else
			{
				this.multiplier = 0;
				this.rectText.X = this.ImageSize.Width + this.rectImage.X;
			}

			if ((this.StateBits & Flags.TextImgY) != 0)
				this.rectText.Y = this.rectImage.Y + this.ImageSize.Height + 1;
			else
				this.rectText.Y = Math.Max(0, (this.RowHeight - this.LineHeight) / 2);

			this.textCenter = this.rectText;
			if ((this.StateBits & Flags.TextCenterX) != 0)
			{
				this.rectCheck = new Point(0, this.rectText.Y);
			}
			else
			{
				this.rectCheck = this.rectText;
				// When left-aligned, a check box takes the text's position, and the text moves
				// right by 13 px (a 12 px box plus a 1 px gap).
				this.textCenter.X += 12 + 1;
			}

			// The gap is added after all positions are set, so it adds space only below the row
			// and does not move any content.
			this.RowHeight += this.ItemGap;
			// Reset corresponding flags
			StateBits &= ~Flags.Dirty;
		}

		public Rectangle GetIconRect(Point point, CategoryItem item)
		{
			int width = this.ImageSize.Width;
			// If selector, move the icon a bit right.
			if ((item.flagBits & CategoryItem.Flags.Selector) != 0)
				width += 12;
			return new Rectangle(
				point.X + this.rectImage.X,
				point.Y + this.rectImage.Y,
				width,
				this.ImageSize.Height
				);
		}

		public Rectangle GetCheckRect(Point point, CategoryItem item)
		{
			// Left-aligned layout: a 10x10 box, offset 2 px right and 1 px down from the check
			// position.
			if ((StateBits & CategoryPaint.Flags.TextCenterX) == 0)
				return new Rectangle(
					point.X + this.rectCheck.X + 1 + 1,
					point.Y + this.rectCheck.Y + 1,
					9 + 1,
					9 + 1);
			// Centred layout: the box goes 13 px left of the centred text and 2 px below its top.
			Rectangle r = this.GetTextRect(point, item);
			r.X -= 12 + 1;
			r.Y += 2;
			r.Width = 9 + 1;
			r.Height = 9 + 1;
			return r;
		}

		/// <summary>
		/// Gets the size of the text.
		/// </summary>
		/// <param name="pt">The point.</param>
		/// <param name="item">The CategoryItem instance.</param>
		/// <returns>A <see cref="Rectangle"/> that represents the text area.</returns>
		public Rectangle GetTextRect(Point pt, CategoryItem item)
		{
			int x, y;

			// The text shifts right for a check box only in left-aligned layout; centred text
			// keeps its position and the box moves instead.
			if ((item.flagBits & CategoryItem.Flags.CheckBox) != 0 &&
				(this.StateBits & CategoryPaint.Flags.TextCenterX) == 0)
			{
				x = pt.X + this.textCenter.X;
				y = pt.Y + this.textCenter.Y;
			}
			else
			{
				x = pt.X + this.rectText.X;
				y = pt.Y + this.rectText.Y;
			}

			return new Rectangle(x - item.textWidth * this.multiplier / 2,
				y,
				item.textWidth,
				this.LineHeight);
		}
		#endregion

		#region Private Methods

		/// <summary>
		/// Determines whether [is need recalc].
		/// </summary>
		/// <returns>
		/// 	<see langword="true"/> if [is need recalc]; otherwise, <see langword="false"/>.
		/// </returns>
		public bool NeedsRecalc
		{
			get
			{
				if ((this.StateBits & Flags.Dirty) != 0)
					return true;

				// With icons enabled, an empty image size means the icon metrics were never
				// measured, so a recalculation is still needed.
				if ((this.CurrentPaintFlags & PaintFlags.Icon) != 0 && this.ImageSize.IsEmpty)
					return true;

				return false;
			}
		}

		/// <summary>
		/// Recalculates the multi height.
		/// </summary>
		public void RecalcMultiHeight(CategoryItems list)
		{
			// Sets MultiHeight if any item's height differs from RowHeight. It is cleared first,
			// so an empty list leaves it cleared.
			this.StateBits &= ~CategoryPaint.Flags.MultiHeight;
			int top = 0;
			foreach (CategoryItem item in list)
			{
				// top is the item's index, not a pixel offset.
				if (item.GetHeight(this, top, true) != this.RowHeight)
					this.StateBits |= CategoryPaint.Flags.MultiHeight;

				top++;
			}
		}
		#endregion

		#region Constants and Fields

		[Flags]
		public enum Flags
		{
			ImgSmall = 0x0001,		// Image drawn is small icon
			TextCenterX = 0x0002,	// Text X align is centered
			ImgCenterX = 0x0004,	// Image X align is centered
			TextImgY = 0x0008,		// Image Y align is relative to Text

			/// <summary>
			/// Covers the four low layout bits that Mode replaces; new layout flags must stay
			/// within this mask.
			/// </summary>
			ModeMask = 0x000F,	// Mask for mode flags

			MultiHeight = 0x10,
			Dirty = 0x20,			// Dirty
			MouseText = 0x40,
			MouseCursor = 0x80,

			ShowSelected = 0x100,	// Show selected item
			Selected = 0x200,	// Category button has been selected
			FullRow = 0x400,	// Full row highlight
			LinkText = 0x800,		// Draw text as link
		}

		[Flags]
		public enum PaintFlags
		{
			Text = 0x01,
			Icon = 0x02,
			Children = 0x04,
			/// <summary>
			/// Full is the combination Text | Icon | Children.
			/// </summary>
			Full = 0x07,

			EraseText = 0x10,
			HiliteOn = 0x20,
			HiliteOff = 0x40,
		}


		private Point textCenter;
		private Point rectImage;
		private Point rectText;
		private Point rectCheck;
		private int multiplier;
		private int imageGap;

		internal int LineHeight;
		internal Size ImageSize;
		internal int RowHeight;
		internal int ItemGap;
		internal Color LinkColor;
		internal Color BackgroundColor;
		internal Color CheckColor;
		internal Rectangle ItemRect;
		internal Rectangle PaintBounds;
		internal CategoryPaint.Flags StateBits;
		internal CategoryListMode CurrentMode;
		internal IUIPaint UiPainter;
		internal ICategoryBarPainter CategoryPainter;
		private Size sizeImageExtra;

		internal Font ItemFont;
		internal Brush TextBrush;
		internal Brush BackBrush;
		internal CategoryList OwnerList;
		internal Pen BorderPen;
		internal CommandPaint CommandPaintState;
		internal PaintFlags CurrentPaintFlags;
		private Region regionClip;
		private Region savedRegionClip;

		internal static System.Drawing.StringFormat TextFormat = new System.Drawing.StringFormat();
		private static CategoryPaint.Flags[] modeFlags;

		#endregion

		static CategoryPaint()
		{
			TextFormat.Alignment = System.Drawing.StringAlignment.Near;
			// Order must match CategoryListMode values: ListView = 0, IconView = 1.
			CategoryPaint.modeFlags = new CategoryPaint.Flags[]
				{
					CategoryPaint.Flags.ImgSmall,
					CategoryPaint.Flags.TextCenterX | CategoryPaint.Flags.ImgCenterX | CategoryPaint.Flags.TextImgY
				};
		}
	}
}
