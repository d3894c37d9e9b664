/*
 * Declares the delegates and enums that describe category bar events, list display modes and bar
 * styles, plus internal flag enums and two internal interfaces for bitmap catalogs and event
 * subscriptions.
 */
namespace DravoTec.WinForms.CategBar
{
	using System.Drawing;
	using DravoTec.WinForms.CategBar.Internal;
	using SysaVo.WinForms.Internal;
	using System;
	using System.Windows.Forms;

	/// <summary>
	/// Event handler for Category events
	/// </summary>
	public delegate void CategoryEventHandler (object sender, CategoryEventArgs e);

	/// <summary>
	/// Event handler for Category paint events
	/// </summary>
	public delegate void CategoryPaintEventHandler(object sender, CategoryPaintEventArgs e);

	#region Enums

	/// <summary>
	/// <see cref="T:DravoTec.WinForms.CategBar.CategoryEvent"></see>
	/// </summary>
	public enum CategoryEvent
	{
		/// <summary>
		/// Values run from 0 in declared order, so CalcMinSize is 6.
		/// </summary>
		CategoryChanged = 0,
		SelectionChanged,
		Check,
		ContextMenu,
		CategoryResized,
		CategoryScrolled,
		CalcMinSize
	};

	/// <summary>
	/// Display modes
	/// </summary>
	public enum CategoryListMode
	{
		ListView = 0,
		IconView
	}

	public enum CategoryBarStyle
	{
		/// <summary>
		/// Standard style
		/// </summary>
		Standard = 0,

		/// <summary>
		/// WinXP style
		/// </summary>
		WinXP,

		/// <summary>
		/// Round style
		/// </summary>
		Round
	}

	internal enum TextAlignment
	{
		Near = 0,
		Center = 1,
		Far = 2,
		Justify = 3,
		/// <summary>
		/// Center2 is an alias with the same value 1 as Center, so the two compare equal.
		/// </summary>
		Center2 = Center
	}

	[Flags]
	internal enum CategoryOptions
	{
		None = 0,
		Selectable = 1,
		Expandable = 2,
		Bordered = 4,
		Hidden = 8,
		/// <summary>
		/// The combined members are unions of the bits above, e.g. SelectableExpandable is 1|2 = 3
		/// and BorderedHidden is 4|8 = 12.
		/// </summary>
		SelectableExpandable = 3,
		BorderedHidden = 12,
		SelectableBordered = 5,
		ExpandableHidden = 10,
		/// <summary>
		/// Raised through Etched reuse bits 1, 2, 4 and 8, so a flag test for Raised also matches
		/// Selectable.
		/// </summary>
		Raised = 1,
		Sunken = 2,
		Flat = 4,
		Etched = 8
	}

	[Flags]
	internal enum ItemStates
	{
		Visible = 1,
		Enabled = 2,
		Focused = 4,
		Hot = 8,
		/// <summary>
		/// StateMask 15 is Visible|Enabled|Focused|Hot; masking with it drops Pressed, Dragged and
		/// Locked.
		/// </summary>
		StateMask = 15,
		Pressed = 16,
		Dragged = 32,
		Locked = 64,
		/// <summary>
		/// The border members reuse bits 1 to 8, and Content 15 covers all four of them; Shadow
		/// shares 32 with Dragged.
		/// </summary>
		OuterBorder = 1,
		TopBorder = 2,
		LeftBorder = 4,
		RightBorder = 8,
		Content = 15,
		Shadow = 32
	}

	[Flags]
	internal enum ObjectFlags
	{
		Visible = 1,
		Enabled = 2,
		Selected = 4,
		Checked = 8,
		Expanded = 16,
		Hovered = 32,
		Pressed = 64,
		Focused = 128,
		Tagged = 256
	}

	[Flags]
	internal enum BorderSides
	{
		Left = 1,
		Top = 2,
		Right = 4,
		Bottom = 8,
		/// <summary>
		/// All is Left|Top|Right|Bottom = 15.
		/// </summary>
		All = 15
	}

	#endregion

	#region Interfaces

	internal interface IBitmapCatalog : IDisposable
	{
		Bitmap GetBitmap(string name);
		int GetCount();
		string GetDescription();
		bool HasEntry(string name);
		void Refresh();
	}

	internal interface IEventRegistry
	{
		void Subscribe(int id, EventHandler handler);
		void ClearSubscriptions();
	}

	#endregion
}
