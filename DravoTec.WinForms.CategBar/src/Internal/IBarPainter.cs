namespace DravoTec.WinForms.CategBar.Internal
{
	using System;
	using System.Drawing;
	using SysaVo.WinForms.Internal;
	using DravoTec.WinForms.CategBar;

	#region Enums

	/// <summary>
	/// Painter item states
	/// </summary>
	[Flags]
	public enum PainterItemStates
	{
		/// <summary>
		/// Normal state
		/// </summary>
		Normal     = 0x0000,
		/// <summary>
		/// Selected
		/// </summary>
		Active     = 0x0001,
		/// <summary>
		/// Current position
		/// </summary>
		Current    = 0x0002,
		/// <summary>
		/// Mouse is hovering over item
		/// </summary>
		HotTrack   = 0x0004,
		/// <summary>
		/// Category button that resides before the selected item
		/// </summary>
		PrevActive = 0x0008
	}

	/// <summary>
	/// Painter rectangles
	/// </summary>
	public enum PainterRect
	{
		/// <summary>
		/// Child control rectangle
		/// </summary>
		Child = 0,
		/// <summary>
		/// Bottom buttons rectangle
		/// </summary>
		Bottom,
		/// <summary>
		/// Child to border rectangle
		/// </summary>
		ChildToBorder,
		/// <summary>
		/// Scrolling frame rectangle
		/// </summary>
		Scroll
	}

	#endregion

	#region Structures

	/// <summary>
	/// Painter sizes
	/// </summary>
	public struct PainterSizes
	{
		/// <summary>
		/// The item height
		/// </summary>
		public int	ItemHeight;
		/// <summary>
		/// The extra space
		/// </summary>
		public int	ExtraSpace;
	}

	#endregion

	#region Interfaces

	/// <summary>
	/// Painter interface
	/// </summary>
	public interface ICategoryBarPainter: IDisposable
	{
		System.Drawing.Rectangle PaintExternal(IGraphicsEx gx, Rectangle r, Size sizeBtn, ColorButton clrButton);
		void PaintItem(IGraphicsEx gx, Rectangle r, Rectangle rClient, Category categ, ColorButton clrButton, PainterItemStates state, Size sizeBtn);
		int PaintSeparator(IGraphicsEx gx, ColorButton clrButton, Rectangle r, int pos, bool horizontal);
		/// <summary>
		/// Receives the line height and fills the item height and extra space in the passed
		/// structure.
		/// </summary>
		void Recalculate(int fontHeight, ref PainterSizes painterSizes);
		/// <summary>
		/// Maps a rectangle to the area of the requested painter region, such as the child or
		/// scroll area.
		/// </summary>
		Rectangle AdjustRect(PainterRect painterRect, Rectangle r);
		Size CalcMinSize(IGraphicsEx gx, string s, Font font);
		PainterFlags Flags{ get;}
		Size SeparatorSize{get;}
		Color SeparatorColor(ColorButton clrButton);
		void RestoreCategoryBar();
	}

	#endregion
}
