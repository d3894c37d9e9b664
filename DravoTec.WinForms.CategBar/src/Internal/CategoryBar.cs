namespace DravoTec.WinForms.CategBar.Internal
{
	using System;
	using SysaVo.WinForms.Internal;
	using System.Drawing;
	using System.Windows.Forms;

	using DravoTec.WinForms;

	#region Flags

	/// <summary>
	/// The state of <see cref="T:Category"></see>.
	/// </summary>
	[Flags]
	public enum CategoryStates
	{
		None = 0,
		/// <summary>
		/// The category is active now.
		/// </summary>
		Active = 0x1,
		/// <summary>
		/// The category has been added to the category bar. The state is applied after category has been added.
		/// </summary>
		Added = 0x2,
		/// <summary>
		/// The category overrides a category of the same type that has been added before.
		/// </summary>
		Replaced = 0x4
	}

	/// <summary>
	/// Flags for <see cref="T:Category"></see>
	/// </summary>
	[Flags]
	public enum CategoryFlags
	{
		Empty = 0,
		/// <summary>
		/// Draw only icons
		/// </summary>
		PaintIcon   = 0x0001
	}

	/// <summary>
	/// Painter flags
	/// </summary>
	[Flags]
	public enum PainterFlags
	{
		/// <summary>
		/// Painter does not draw or fill the internals.
		/// </summary>
		NoBackground	= 0x0001,
		/// <summary>
		/// Painter draws simple separator (A la GDI)
		/// </summary>
		SimpleSeparator	= 0x0002
	}

	#endregion

	#region Interfaces

	/// <summary>
	/// Category bar interface.
	/// </summary>
	public interface ICategoryBar
	{
		///<summary>
		///Return the big painter.
		///</summary>
		IUIPaint UIPaintBig{ get;}

		///<summary>
		///Return the small painter.
		///</summary>
		IUIPaint UIPaintSmall{ get;}
		
		///<summary>
		///Get or set the font.
		///</summary>
		Font	Font{get;		set;}

		///<summary>
		///Get the selected category.
		///</summary>
		Category SelectedCategory{get;}

		///<summary>
		///Notify of an event.
		///</summary>
		///<param name="category">The Category instance</param>
		///<param name="categoryDetail">The category object</param>
		///<param name="categEvent">The event</param>
		///<param name="x">The x coordinate</param>
		///<param name="y">The y coordinate</param>
		void SendClick(Category category, ICategoryObject categoryDetail, CategoryEvent categEvent, int x, int y);

		///<summary>
		///Notify of a paint.
		///</summary>
		///<param name="gx">The <see cref="IGraphicsEx">Graphics</see> instance</param>
		///<param name="r">The paint rectangle</param>
		///<param name="categoryDetail">The category object</param>
		///<param name="catPaint">The paint info</param>
		void SendPaint(IGraphicsEx gx, Rectangle r, ICategoryObject categoryDetail, CategoryPaint catPaint);
		
		///<summary>
		///Get or set the cursor.
		///</summary>
		Object Cursor{ get;set;}

		///<summary>
		///Capture or release the mouse for a category.
		///</summary>
		///<param name="capture"></param>
		///<param name="category"></param>
		void CaptureChild(bool capture, Category category);

		///<summary>
		///Create a graphics instance.
		///</summary>
		///<param name="category"></param>
		IGraphicsEx CreateGraphicsExt(Category category);
		
		///<summary>
		///Return back fill color.
		///</summary>
		System.Drawing.Color BackColor{ get;}
		
		///<summary>
		///Return inside fill color.
		///</summary>
		System.Drawing.Color InsideColor{get;}

		///<summary>
		///Invalidate the rectangle
		///</summary>
		///<param name="r">The Rectangle instance</param>
		void InvalidateRect(Rectangle r);

		///<summary>
		///Update the control.
		///</summary>
		void Update();

		///<summary>
		///Get the child control.
		///</summary>
		Object Control{ get;}

		///<summary>
		///Get the colors.
		///</summary>
		ColorButton Colors{ get;}

		///<summary>
		///Get or set the painter.
		///</summary>
		ICategoryBarPainter Painter{ get;set;}

		/// <summary>
		/// Get or set the mouse listener.
		/// </summary>
		IDockableBarMouse MouseListener{get;set;}

		///<summary>
		///Update the scroll bar.
		///</summary>
		void UpdateScroll(bool repaint);

		/// <summary>
		/// Get the link host.
		/// </summary>
		ILinkHost LinkHost{get;}

		/// <summary>
		/// Gets or sets the outer extension control.
		/// </summary>
		/// <value>The outer extension control.</value>
		IExtensionX OwnerExtension{
			get;

			set;
			}

		/// <summary>
		/// Updates the size.
		/// </summary>
		void UpdateSize();
	}

	/// <summary>
	/// Category interface.
	/// </summary>
	public interface ICategory : System.Collections.IEnumerable
	{
		///<summary>
		///Activates the category.
		///</summary>
		///<param name="catBar">The category bar.</param>
		///<param name="state">The <see cref="CategoryStates">CategoryStates</see> to switch to.</param>
		///<param name="user">Specifies this is user initiated action</param>
		void Activate(ICategoryBar catBar, CategoryStates state, bool user);

		///<summary>
		///Paints the category.
		///</summary>
		///<param name="r">Paint rectangle</param>
		void Paint(IGraphicsEx gx, Rectangle r, ColorButton clrButton);

		/// <summary>
		/// Item area rectangle.
		/// </summary>
		Rectangle Bounds{get;set;}

		///<summary>
		///Calculates the minimal size of the CategoryList.
		///</summary>
		Size CalcMinSize(IGraphicsEx gx);

		///<summary>
		///Notify of size change.
		///</summary>
		void UpdateSize();

		///<summary>
		///Sets / gets the painter.
		///</summary>
		ICategoryBarPainter Painter{get;set;}

		///<summary>
		///Which font to use
		///</summary>
		Font Font{get;}

		CategoryFlags Flags{get;}
		Category Category{get;set;}
	}

	#endregion
}
