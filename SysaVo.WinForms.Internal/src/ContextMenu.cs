/*
 * Shows a borderless drop-down form with a left column of IContextMenuItem rows and, to its right,
 * at most one IMenuControl wrapped in a Panel; when the Command names a control type and has no
 * sub items, only that control is shown. Callers get the form from GetMenu, fill MenuItems, set
 * Command, MenuContext, Title and FixedSize, then call PrepareLayout. LayoutMenu and DimensionMenu
 * position the rows, size the form and pick an item to select. Selecting an item with a
 * ControlTypeName builds its control by reflection, once per type name, and hosts it. When
 * FixedSize limits the rows, the scroll buttons shift scrollOffset and RelayoutItems repositions
 * the rows, while the mouse handlers and OnPaint share the hover, press and selection state.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Drawing.Drawing2D;

namespace SysaVo.WinForms.Internal
{
	/// <summary>
	/// A context menu to display in clicking a control/menu item.
	/// </summary>
	public class ContextMenu : DropDownForm
	{
		#region consts
		/// <summary>
		/// Width in pixels of the gradient strip on the left edge; separator lines also start at
		/// this x.
		/// </summary>
		public const int SideGradientSize = 25;
		public const int BottomSeparation = 4;
		public const int TopSeparation = 2;
		public const int RightSeparation = 1;
		public const int TextSeparation = 57;
		/// <summary>
		/// ScrollButtonSpace is the extra height reserved when scroll buttons show;
		/// ScrollButtonHeight is each button's height, used both for drawing and for hit tests.
		/// </summary>
		public const int ScrollButtonSpace = 10;
		public const int ScrollButtonHeight = 8;
		#endregion

		#region private fields
		const int lw = 20;
		/// <summary>
		/// The Panel currently in Controls; its first child is the IMenuControl shown beside the
		/// rows, and several members cast Controls[0] on that basis.
		/// </summary>
		Control control;
		IContextMenuItem selecteditem;
		IContextMenuItem highlighteditem;
		List<IContextMenuItem> menuitems;
		/// <summary>
		/// Item lookup by ID, rebuilt on each layout; items with ID -1 are left out, and a repeated
		/// ID throws from Dictionary.Add.
		/// </summary>
		Dictionary<int, IContextMenuItem> mapMenuItem;
		/// <summary>
		/// Width of the row column: the widest row plus 2 for the border; the hosted panel is
		/// placed at this x.
		/// </summary>
		int menuWidth;
		/// <summary>
		/// Index of the first row shown while scrolling, kept between 0 and item count minus
		/// FixedSize.
		/// </summary>
		int scrollOffset;
		/// <summary>
		/// Row height used by ComputedFixedHeight and by the fit check in DimensionMenu; it is set
		/// from the first item's height on each layout.
		/// </summary>
		int tallest;
		/// <summary>
		/// Cached result of DesiredHeight; setting it to -1 makes the next read recompute it.
		/// </summary>
		int desiredHeight;
		ScrollButtonState upbuttonstate, downbuttonstate;
		/// <summary>
		/// Largest width among shown hosted controls; EnsureItemControl grows it and LayoutMenu
		/// applies it to every cached control.
		/// </summary>
		int controlWidth;
		/// <summary>
		/// The menu that GetMenu hands out, shared by all callers.
		/// </summary>
		private static ContextMenu singleMenu;
		object owner;
		ICommand command;
		/// <summary>
		/// One IMenuControl per control type name, so items naming the same type share one
		/// instance.
		/// </summary>
		Dictionary<string, IMenuControl> controlCache;
		string title;
		object menuContext;
		int fixedSize = -1;
		/// <summary>
		/// Pressed lasts through mouse moves until OnMouseUp; OnPaint sets Disabled at either end
		/// of the scroll range.
		/// </summary>
		enum ScrollButtonState 
		{
			Normal, Hovered, Pressed, Disabled
		}
		#endregion

		/// <summary>
		/// Gets a menu. Reuses an existing menu window unless a new one is requested.
		/// </summary>
		/// <param name="owner">The owner of whoever is requesting the menu.</param>
		/// <param name="createNew">Whether to close an existing menu and create a new one.</param>
		/// <returns>The context menu.</returns>
		public static ContextMenu GetMenu(object owner, bool createNew)
		{
			// Closing the old menu and dropping the reference means a fresh form is always built;
			// a menu that is already disposed is only dropped.
			if (createNew)
			{
				if (singleMenu != null)
				{
					if (singleMenu.IsDisposed)
						singleMenu = null;
					else
					{
						singleMenu.Close();
					}
				}
				singleMenu = null;
			}
			// Without createNew the existing form comes back with its old owner; the owner
			// argument is only used when a new form is built.
			if (singleMenu == null)
				singleMenu = new ContextMenu(owner);
			return singleMenu;
		}

		/// <summary>
		/// Gets a new menu, closing any existing one.
		/// </summary>
		/// <param name="owner">The owner menu.</param>
		/// <returns>The menu.</returns>
		public static ContextMenu GetMenu(object owner)
		{
			return GetMenu(owner, true);
		}

		#region Private Constructor
		/// <summary>
		/// Creates a new context menu.
		/// </summary>
		/// <param name="owner">The owner of the control.</param>
		ContextMenu(object owner)
		{
			// The owner is cast to Control here and in the close handlers, so it must be a Control
			// or the cast throws InvalidCastException.
			this.owner = owner;
			this.Size = new Size(0, 0);
			this.AutoScaleMode = AutoScaleMode.Dpi;
			this.AutoScaleDimensions = new SizeF(96F, 96F);
			this.DoubleBuffered = true;

			controlCache = new Dictionary<string, IMenuControl>();

			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.AutoClose = false;
			// AutoSize lets the form grow to hold the hosted panel; LayoutMenu also sets
			// MinimumSize so the form cannot shrink below the row layout.
			this.AutoSize = true;

			((Control)this.owner).VisibleChanged += new EventHandler(ContextMenu_VisibleChanged);
		}

		/// <summary>
		/// Any visibility change of the owner, to shown or to hidden, detaches this handler and
		/// closes the menu.
		/// </summary>
		void ContextMenu_VisibleChanged(object sender, EventArgs e)
		{
			((Control)this.owner).VisibleChanged -= new EventHandler(ContextMenu_VisibleChanged);
			this.Close();
		}
		#endregion

		#region public/internal/protected properties
		/// <summary>
		/// Scroll buttons need a positive FixedSize and a DesiredHeight above both the capped
		/// height plus 10 and the form height plus 10. Example: eight rows of 20 with FixedSize 5
		/// give a capped height of 121, so 131 &lt; 168 and the buttons show if the form is shorter
		/// than 158.
		/// </summary>
		bool ShouldDrawScrollButtons
		{
			get
			{
				return this.FixedSize > 0 && ComputedFixedHeight + ScrollButtonSpace < DesiredHeight &&
					this.Height + ScrollButtonSpace < DesiredHeight;
			}
		}
		/// <summary>
		/// With no row limit this is just the form height. Otherwise it sums 3 of top padding,
		/// every item's height, 3 once at the first item without a control type, and 2 at the
		/// bottom. Example: eight plain rows of 20 give 3+160+3+2 = 168.
		/// </summary>
		int DesiredHeight
		{
			get
			{
				if (this.FixedSize < 0)
					return this.Height;
				if (desiredHeight >= 0)
					return desiredHeight;
				int tmpDH = 3;
				bool first = true;
				foreach (IContextMenuItem item in this.menuitems)
				{
					tmpDH += item.Height;
					if (string.IsNullOrEmpty(item.ControlTypeName))
					{
						if (first)
						{
							tmpDH += 3;
						}
						first = false;
					}
				}
				tmpDH += 2;
				desiredHeight = tmpDH;
				return desiredHeight;
			}
		}
		/// <summary>
		/// FixedSize rows, or fewer when the list is shorter, at the tallest height plus 21 of
		/// padding; tallest 20, FixedSize 5 and three items give 60+21 = 81.
		/// </summary>
		int ComputedFixedHeight
		{
			get
			{
				return
					this.tallest * Math.Min(FixedSize, this.menuitems.Count) +
					16 + 2 + 3;
			}
		}
		/// <summary>
		/// Gets whether or not the menu is composed of controls.
		/// </summary>
		public bool HasControls
		{
			get
			{
				// True once any control has been created, even one whose ShouldShow rejected the
				// context.
				return controlCache.Count > 0;
			}
		}
		/// <summary>
		/// Gets an editable list of menu items.
		/// </summary>
		public List<IContextMenuItem> MenuItems
		{
			get
			{
				// The list is created on first access; the layout methods read the field directly,
				// so MenuItems must have been accessed before PrepareLayout.
				if (menuitems == null)
					menuitems = new List<IContextMenuItem>();
				return menuitems;
			}
		}
		#endregion

		#region Closing/Closed Event Overrides
		/// <summary>
		/// Handles the closing of the control.
		/// </summary>
		/// <param name="e">The event args.</param>
		protected override void OnClosing(CancelEventArgs e)
		{
			base.OnClosing(e);
			// Handlers are removed from the owner's form and from the owner; removing a handler
			// that was never added does nothing.
			Form parent = ((Control)this.owner).FindForm();
			parent.MouseClick -= new MouseEventHandler(OnOwnerMouseClick);
			parent.Move -= new EventHandler(OnOwnerFormMove);
			((Control)this.owner).MouseClick -= new MouseEventHandler(OnOwnerMouseClick);
			((Control)this.owner).VisibleChanged -= new EventHandler(ContextMenu_VisibleChanged);
		}

		/// <summary>
		/// Any move of the owner's form closes the menu while it is visible.
		/// </summary>
		internal void OnOwnerFormMove(object sender, EventArgs e)
		{
			if (this.Visible)
				this.Close();
		}

		internal void OnOwnerMouseClick(object sender, EventArgs e)
		{
			// MousePosition is in screen coordinates, so it is mapped to this form's client area
			// before the test; clicks inside the menu keep it open.
			if (Visible && !ClientRectangle.Contains(this.PointToClient(MousePosition)))
			{
				this.Close();
			}
		}
		#endregion

		#region Placement Methods
		/// <summary>
		/// Returns whether the item stays in the menu. Plain items always stay. A control item
		/// creates its control on demand and stays only when ShouldShow accepts MenuContext; only
		/// controls that are shown widen controlWidth.
		/// </summary>
		private bool EnsureItemControl(IContextMenuItem item)
		{
			string controlTypeName = item.ControlTypeName;
			if (string.IsNullOrEmpty(controlTypeName))
				return true;
			CreateMenuControl(controlTypeName, item);
			IMenuControl menuControl = controlCache[controlTypeName];
			bool show = menuControl.ShouldShow(MenuContext);
			if (!show)
				return show;
			this.controlWidth = Math.Max(this.controlWidth, ((Control)menuControl).Width);
			return show;
		}

		private void LayoutMenu()
		{
			// Height starts at 1 so that control creation and DimensionMenu take their heights
			// from the controls and rows, not from the previous layout.
			this.Height = 1;
			IContextMenuItem toSelect = this.selecteditem;
			bool hasSeparator = false;
			bool hasItems = false;
			if (menuitems.Count > 0)
				this.tallest = menuitems[0].Height;
			mapMenuItem = new Dictionary<int, IContextMenuItem>();
			List<IContextMenuItem> hiddenItems = new List<IContextMenuItem>();
			foreach (IContextMenuItem item in menuitems)
			{
				if (item.ID != -1)
					mapMenuItem.Add(item.ID, item);
				item.Menu = this;
				// Every item starts hidden; DimensionMenu makes visible only the rows that fit.
				item.Visible = false;
				if (!EnsureItemControl(item))
				{
					// Rejected items are collected and removed after the loop, because the list
					// cannot change while it is being enumerated.
					hiddenItems.Add(item);
					continue;
				}
				// hasSeparator ends true only if the last after-separator item follows a regular
				// item. Regular, regular, after gives true; after, regular gives false.
				hasItems |= !item.AfterSeparator;
				if (item.AfterSeparator)
					hasSeparator = hasItems;
				// Items with an ID below -1 are never chosen as the initial selection.
				if (item.ID < -1)
					continue;
				// Starting from the current selection, or else the first selectable item, a
				// regular item whose ID equals Command.SelectedItemIndex takes over. Once a
				// candidate exists this reads Command, so Command must be set.
				if (toSelect == null || (this.Command.SelectedItemIndex == item.ID && !item.AfterSeparator))
					toSelect = item;
			}
			foreach (IContextMenuItem item in hiddenItems)
				menuitems.Remove(item);

			// The separator gap is used only when a hosted control exists; OnPaint applies the
			// same rule when drawing it.
			hasSeparator &= controlCache.Count > 0;
			// true tells DimensionMenu to skip the gap; it comes back false when the rows that fit
			// stopped before the first after-separator item.
			bool separatorPlaced = !hasSeparator;
			int height = DimensionMenu(ref separatorPlaced);
			// When scrolling cut the list before the separator, its 3 pixels are still reserved.
			if (!separatorPlaced && hasSeparator && ShouldDrawScrollButtons)
				height += 3;
			// Every cached control, shown or not, is stretched to at least the row column's height
			// and set to the common controlWidth.
			foreach (IMenuControl menuControl in this.controlCache.Values)
			{
				Control c = (Control)menuControl;
				c.Height = Math.Max(height, c.Height);
				c.Width = controlWidth;
			}
			// 2 pixels go to the bottom border, then room is added for the scroll buttons and the
			// 20-pixel title strip.
			height += 2;
			if (ShouldDrawScrollButtons)
				height += ScrollButtonSpace;
			if (HasTitle)
				height += 20;
			// MinimumSize pins the computed size so AutoSize cannot shrink the form below the
			// layout.
			this.Size = new Size(menuWidth, height);
			this.MinimumSize = new Size(menuWidth, height);
			// Selection comes last so the panel is placed at the final menuWidth; SelectItem
			// ignores a plain item.
			if (toSelect != null)
				SelectItem(toSelect);
		}

		/// <summary>
		/// Repeats LayoutMenu's item pass for scrolling. It remaps IDs and repositions rows but
		/// leaves hidden items, control sizes and form size alone, and its SelectedItemIndex match
		/// also accepts after-separator items.
		/// </summary>
		private void RelayoutItems()
		{
			IContextMenuItem toSelect = this.selecteditem;
			bool hasSeparator = false;
			bool hasItems = false;
			if (menuitems.Count > 0)
				this.tallest = menuitems[0].Height;
			mapMenuItem = new Dictionary<int, IContextMenuItem>();
			foreach (IContextMenuItem item in menuitems)
			{
				if (item.ID != -1)
					mapMenuItem.Add(item.ID, item);
				item.Menu = this;
				item.Visible = false;
				hasItems |= !item.AfterSeparator;
				if (item.AfterSeparator)
					hasSeparator = hasItems;
				if (item.ID < -1)
					continue;
				if (toSelect == null || this.Command.SelectedItemIndex == item.ID)
					toSelect = item;
			}
			hasSeparator &= controlCache.Count > 0;
			bool separatorPlaced = !hasSeparator;
			DimensionMenu(ref separatorPlaced);
			if (toSelect != null)
				SelectItem(toSelect);
		}

		/// <summary>
		/// Places visible rows top-down from scrollOffset and returns the column height, setting
		/// menuWidth and giving every item the widest row width. separatorPlaced goes in as whether
		/// to skip the gap and comes out true once the gap is inserted.
		/// </summary>
		private int DimensionMenu(ref bool separatorPlaced)
		{
			int maxTextWidth = 0;
			int curHeight = 3;
			if (ShouldDrawScrollButtons)
				curHeight += ScrollButtonSpace;
			if (HasTitle)
				curHeight += 20;
			// 12 pixels are taken off the form and control heights before they act as the height
			// limit.
			const int titleHeight = 12;
			int maxHeight = Math.Max(ComputedFixedHeight, this.Height - titleHeight);
			foreach (IMenuControl c in this.controlCache.Values)
			{
				maxHeight = Math.Max(maxHeight, ((Control)c).Height - titleHeight);
			}
			bool hasItems = false;
			foreach (IContextMenuItem menuitem in menuitems)
			{
				hasItems |= !menuitem.AfterSeparator;
				menuitem.Visible = false;
			}
			// With scroll buttons the offset is clamped so the last page stays full: eight items,
			// FixedSize 5 and offset 4 give min(4, 3) = 3. Without the buttons the offset resets
			// to 0.
			this.scrollOffset = ShouldDrawScrollButtons ? Math.Min(this.scrollOffset, menuitems.Count - FixedSize) : 0;
			for (int i = 0; i < menuitems.Count; i++)
			{
				int index = i + this.scrollOffset;
				if (index >= menuitems.Count)
					break;
				IContextMenuItem menuitem = menuitems[index];
				// With scroll buttons, rows stop once one more row of the tallest height would
				// pass maxHeight; without them every row from the offset is shown.
				if (ShouldDrawScrollButtons && this.tallest + curHeight > maxHeight)
					break;
				menuitem.Visible = true;
				// A 3-pixel gap goes before the first after-separator row, only if a regular row
				// exists and the gap was not placed yet.
				if (hasItems && !separatorPlaced && menuitem.AfterSeparator)
				{
					curHeight += 3;
					separatorPlaced = true;
				}
				maxTextWidth = Math.Max(maxTextWidth, menuitem.Width);
				menuitem.Location = new System.Drawing.Point(1, curHeight);
				curHeight += menuitem.Height;
			}
			// Hidden rows also get the common width, so they line up when scrolled into view.
			foreach (IContextMenuItem menuitem in menuitems)
			{
				menuitem.Width = maxTextWidth;
			}
			this.menuWidth = maxTextWidth + 2;
			// The result is never below maxHeight, so the column at least matches the capped
			// height or the tallest control.
			curHeight = Math.Max(curHeight, maxHeight);
			// In full mode the form widens to hold the row column, a 1-pixel divider and the
			// panel; the panel sits below the title strip when there is a title.
			if (!DisplaySubControlOnly && this.control != null)
			{
				this.Width = menuWidth + controlWidth + 1;
				this.control.Location = new System.Drawing.Point(menuWidth, HasTitle ? 20 : 1);
			}
			return curHeight;
		}

		/// <summary>
		/// Binds the cached control for controlTypeName to menuitem, wraps it in a new auto-sized
		/// Panel that replaces the previous one, and records commandId as the command's
		/// SelectedItemIndex. The control must already be in controlCache, or the lookup throws
		/// KeyNotFoundException.
		/// </summary>
		private void PlaceAndSizeMenuItems(string controlTypeName, int commandId, IContextMenuItem menuitem)
		{
			IMenuControl menuControl = controlCache[controlTypeName];
			// These calls run on every selection, including when the same control is shown again
			// for another item.
			menuControl.InitializeSubControls();
			menuControl.Owner = this.owner;
			menuControl.Reset();
			menuControl.MenuItem = menuitem;
			menuControl.LoadContext(this.MenuContext);
			// Layout is suspended while the panel is swapped, then resumed with a layout pass at
			// the end.
			SuspendLayout();

			if (this.control != null)
			{
				Controls.Remove(this.control);
			}

			Panel panel = new Panel();
			panel.AutoSize = true;
			panel.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			panel.Controls.Add((Control)menuControl);
			Controls.Add(panel);

			((UserControl)menuControl).AutoScaleDimensions = new SizeF(96F, 96F);
			((UserControl)menuControl).AutoScaleMode = AutoScaleMode.Dpi;

			int maxHeight = Math.Max(this.Height, ((Control)menuControl).Height);
			// The panel's minimum height is the taller of form and control, less 4 pixels of
			// border and, when there is a title, the 20-pixel strip.
			panel.MinimumSize = new Size(controlWidth, maxHeight - 4 - (HasTitle ? 20 : 0));
			this.control = panel;

			if (!DisplaySubControlOnly)
			{
				this.Width = menuWidth + controlWidth + 1;
				this.control.Location = new System.Drawing.Point(menuWidth, HasTitle ? 20 : 1);
			}

			// Recording the ID lets the next LayoutMenu reselect this item; RawLayout passes the
			// command's own ID here.
			this.Command.SelectedItemIndex = commandId;
			ResumeLayout(true);
			Invalidate();
		}
		#endregion

		#region Selection Methods
		/// <summary>
		/// Returns false when the hovered item is unchanged. The previous item loses Highlighted by
		/// XOR, which relies on the flag having been set with OR when that item became hovered.
		/// </summary>
		internal bool SetHoveredItem(IContextMenuItem item)
		{
			if (item == this.highlighteditem)
				return false;
			if (this.highlighteditem != null)
			{
				this.highlighteditem.State ^= SysaVo.WinForms.Internal.DrawItemCmdState.Highlighted;
			}
			if (item != null)
			{
				item.State |= SysaVo.WinForms.Internal.DrawItemCmdState.Highlighted;
			}
			this.highlighteditem = item;
			return true;
		}
		/// <summary>
		/// After the item handles its own click, a menu that stays open is laid out again with
		/// separatorPlaced false so the gap is allowed, and the hover is refreshed at the click
		/// point.
		/// </summary>
		private void HandleClick(IContextMenuItem menuItem, MouseEventArgs e)
		{
			menuItem.OnClick(e);
			if (menuItem.CloseOnClick)
			{
				Close();
				return;
			}

			bool separatorPlaced = false;
			DimensionMenu(ref separatorPlaced);
			HighlightItem(e.Location);
			bool showControl = !string.IsNullOrEmpty(menuItem.ControlTypeName);
			bool selected = this.selecteditem == menuItem;
			// Clicking an after-separator item selects the first item when the clicked item, or
			// any after-separator item, was selected; the list is not empty because the clicked
			// item came from it.
			if (menuItem.AfterSeparator)
			{
				if (selected || (this.selecteditem != null && this.selecteditem.AfterSeparator))
					SelectItem(menuitems[0]);
			}
			else if (showControl)
			{
				// Clicking the item already selected, or one that layout removed, reloads
				// MenuContext into the shown control instead of rebuilding it.
				if (!selected && menuitems.Contains(menuItem))
					SelectItem(menuItem);
				else
					((IMenuControl)control.Controls[0]).LoadContext(this.MenuContext);
			}
			Invalidate();
		}

		/// <summary>
		/// Keeps Selected on a single item: the old item is cleared before the new one is set.
		/// </summary>
		private void SetSelectedItem(IContextMenuItem menuItem)
		{
			if (selecteditem == menuItem)
				return;
			if (selecteditem != null)
				selecteditem.Selected = false;
			selecteditem = menuItem;
			if (menuItem != null)
				menuItem.Selected = true;
		}

		private void SelectItem(IContextMenuItem menuItem)
		{
			if (menuItem == null)
			{
				SetSelectedItem(null);
				return;
			}
			// Items without a control type cannot be selected; the current selection and panel
			// stay as they are.
			if (string.IsNullOrEmpty(menuItem.ControlTypeName))
				return;
			SetSelectedItem(menuItem);
			PlaceAndSizeMenuItems(menuItem.ControlTypeName, menuItem.ID, menuItem);
		}

		/// <summary>
		/// After the form's own close handling, the hosted control, if one was shown, is told about
		/// the close.
		/// </summary>
		protected override void OnClosed(EventArgs e)
		{
			base.OnClosed(e);
			if (this.control != null)
			{
				((IMenuControl)control.Controls[0]).OnClosed(e);
			}
		}
		#endregion

		#region Overrides
		/// <summary>
		/// Moves the hosted control along with the form.
		/// </summary>
		protected override void SetLocation(Point newLocation)
		{
			base.SetLocation(newLocation);
			if (this.control != null)
			{
				((IMenuControl)control.Controls[0]).SetLocation(newLocation);
			}
		}
		/// <summary>
		/// Dependent windows are reported only while a control is shown; the control's answer is
		/// checked before the base class.
		/// </summary>
		protected override bool HasDependantWindows
		{
			get
			{
				if (this.control == null)
					return false;
				if (((IMenuControl)control.Controls[0]).HasDependantWindows)
					return true;
				return base.HasDependantWindows;
			}
		}
		/// <summary>
		/// Scroll button hover is tracked even when the buttons are not drawn; a pressed button
		/// keeps its state until release.
		/// </summary>
		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove (e);
			if (DisplaySubControlOnly)
				return;

			// The hit areas run across the form 3 pixels in from each side; the lower one ends 4
			// pixels above the bottom, so Height 150 puts it at y 138 to 146.
			Rectangle rtop = new Rectangle(3, 3, Width - 6, ScrollButtonHeight);
			Rectangle rbottom = new Rectangle(3, Height - 4 - ScrollButtonHeight, Width - 6, ScrollButtonHeight);
			if (upbuttonstate != ScrollButtonState.Pressed)
			{
				if (rtop.Contains(e.Location))
					upbuttonstate = ScrollButtonState.Hovered;
				else
					upbuttonstate = ScrollButtonState.Normal;
			}
			if (downbuttonstate != ScrollButtonState.Pressed)
			{
				if (rbottom.Contains(e.Location))
					downbuttonstate = ScrollButtonState.Hovered;
				else
					downbuttonstate = ScrollButtonState.Normal;
			}

			this.HighlightItem(e.Location);
			this.Invalidate();
		}

		/// <summary>
		/// A point over the hosted panel clears the hover; otherwise the first visible row
		/// containing the point is hovered, or none.
		/// </summary>
		private void HighlightItem(Point location)
		{
			IContextMenuItem found = null;
			if (this.control == null || !this.control.Bounds.Contains(location))
			{
				foreach (IContextMenuItem item in this.menuitems)
				{
					if (!item.Visible)
						continue;
					Rectangle rectangle = new Rectangle(item.Location, new Size(item.Width, item.Height));
					if (rectangle.Contains(location))
					{
						found = item;
						break;
					}
				}
			}
			this.SetHoveredItem(found);
		}

		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);
			this.SetHoveredItem(null);
			Invalidate();
		}

		/// <summary>
		/// Both buttons go back to Hovered first; OnPaint sets Disabled again at either end of the
		/// range.
		/// </summary>
		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp (e);
			if (DisplaySubControlOnly)
				return;

			this.downbuttonstate = ScrollButtonState.Hovered;
			this.upbuttonstate = ScrollButtonState.Hovered;
			Rectangle rtop = new Rectangle(3, 3, Width - 6, ScrollButtonHeight);
			Rectangle rbottom = new Rectangle(3, Height - 4 - ScrollButtonHeight, Width - 6, ScrollButtonHeight);
			// A release over a scroll button scrolls one row and is not treated as an item click.
			if (ShouldDrawScrollButtons && rtop.Contains(e.Location))
			{
				ScrollUp();
				return;
			}
			if (ShouldDrawScrollButtons && rbottom.Contains(e.Location))
			{
				ScrollDown();
				return;
			}
			// Otherwise the first visible row under the pointer receives the click.
			foreach (IContextMenuItem item in this.menuitems)
			{
				Rectangle rectangle = new Rectangle(item.Location, new Size(item.Width, item.Height));
				if (item.Visible && rectangle.Contains(e.Location))
				{
					HandleClick(item, e);
					Invalidate();
					return;
				}
			}
		}

		protected override void Dispose(bool disposing)
		{
			base.Dispose (disposing);
		}
		/// <summary>
		/// A press in either button area is consumed without calling the base handler, even when no
		/// buttons are drawn.
		/// </summary>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			Rectangle rtop = new Rectangle(3, 3, Width - 6, ScrollButtonHeight);
			Rectangle rbottom = new Rectangle(3, Height - 4 - ScrollButtonHeight, Width - 6, ScrollButtonHeight);
			if (rtop.Contains(e.Location))
			{
				upbuttonstate = ScrollButtonState.Pressed;
				this.Invalidate();
				return;
			}
			if (rbottom.Contains(e.Location))
			{
				downbuttonstate = ScrollButtonState.Pressed;
				this.Invalidate();
				return;
			}
			base.OnMouseDown (e);
		}
		/// <summary>
		/// ScrollUp stops at offset 0 and ScrollDown stops once the last FixedSize items show;
		/// eight items with FixedSize 5 stop it at 3.
		/// </summary>
		void ScrollUp()
		{
			if (this.scrollOffset == 0)
				return;
			scrollOffset--;
			RelayoutItems();
			Invalidate();
		}
		void ScrollDown()
		{
			if (this.scrollOffset == menuitems.Count - FixedSize)
				return;
			scrollOffset++;
			RelayoutItems();
			Invalidate();
		}
		/// <summary>
		/// Draws the vertical divider at x = menuWidth - 1 from start down to the bottom of the
		/// clip area. Beside the selected row the divider uses the selected background colour, so
		/// the row looks joined to the panel; if that row is scrolled out, the divider is drawn
		/// unbroken.
		/// </summary>
		private void DrawV1Highlight(PaintEventArgs e, IContextMenuItem item, Point start)
		{
			Rectangle rItem = e.ClipRectangle;
			Graphics g = e.Graphics;

			int leftX = menuWidth - 1;
			int leftY = item.Location.Y;
			start.X = leftX;
			Point location = new Point(leftX, leftY);
			Point itemBottom = new Point(leftX, leftY + item.Height - 2);
			Point bottom = new Point(leftX, rItem.Height);

			using (Pen penHighlightBorder = new Pen(MenuColors.MenuBorderSelected))
			{
				if (item.Visible)
				{
					g.DrawLine(penHighlightBorder, start, location);
					location.Y += 1;
					using (Pen ph2 = new Pen(MenuColors.MenuBackSelected))
						g.DrawLine(ph2, location, itemBottom);
					bottom.Y += 1;
					g.DrawLine(penHighlightBorder, itemBottom, bottom);
				}
				else
				{
					g.DrawLine(penHighlightBorder, start, bottom);
				}
			}
		}

		/// <summary>
		/// Draws the separator as two dashed lines, light then dark, in the two pixels above row t,
		/// from the gradient strip to the right border; it always returns true, which the caller
		/// stores as the separator being drawn.
		/// </summary>
		private bool DrawV1MenuItem(PaintEventArgs e, bool first, IContextMenuItem t)
		{
			Pen separatorColor;
			separatorColor = new Pen(MenuColors.MenuBorderSeparatorLight, 1.0f);
			separatorColor.DashStyle = DashStyle.Dash;
			using (separatorColor)
				e.Graphics.DrawLine(separatorColor, new Point(SideGradientSize, e.ClipRectangle.Y + t.Location.Y - 2)
					, new Point(menuWidth - 2, e.ClipRectangle.Y + t.Location.Y - 2));
			using (separatorColor = new Pen(MenuColors.MenuBorderSeparatorDark, 1.0f))
			{
				separatorColor.DashStyle = DashStyle.Dash;
				e.Graphics.DrawLine(separatorColor, new Point(SideGradientSize, e.ClipRectangle.Y + t.Location.Y - 1)
					, new Point(menuWidth - 2, e.ClipRectangle.Y + t.Location.Y - 1));
			}
			first = true;
			return first;
		}
		private void DrawButtons(PaintEventArgs e)
		{
			Color upbuttonColor = GetButtonColor(upbuttonstate);
			Color downbuttonColor = GetButtonColor(downbuttonstate);
			int buttonWidth = menuWidth - 1;
			// The up button sits at (3,3) across the row column; its arrow is centred using
			// menuWidth, while the down arrow uses the button width.
			Rectangle rbutton = new Rectangle(3, 3, buttonWidth - 6, ScrollButtonHeight);

			if (upbuttonstate != ScrollButtonState.Disabled)
			{
				if (upbuttonstate == ScrollButtonState.Pressed)
					using (Brush brush = new SolidBrush(MenuColors.MenuBackHighlighted))
						e.Graphics.FillRectangle(brush, rbutton);

				using (Pen p = new Pen(upbuttonColor))
				{
					if (upbuttonstate != ScrollButtonState.Normal)
						e.Graphics.DrawRectangle(p, rbutton);
					Point p1, p2, p3;
					// Up arrow: apex 2 pixels below the button top, base 7 below, 8 pixels wide;
					// the down arrow flips this, with its apex at 6 and base at 2.
					p1 = new Point(rbutton.X + menuWidth / 2, rbutton.Y + 2);
					p2 = new Point(rbutton.X + menuWidth / 2 - 4, rbutton.Y + 7);
					p3 = new Point(rbutton.X + menuWidth / 2 + 4, rbutton.Y + 7);
					using (Brush pb = new SolidBrush(upbuttonColor))
					using (GraphicsPath triPath = new GraphicsPath())
					{
						triPath.AddLines(new Point[] { p2, p1, p3 });
						e.Graphics.FillPath(pb, triPath);
					}
				}
			}

			if (downbuttonstate == ScrollButtonState.Disabled)
				return;

			// The down button sits 4 pixels above the bottom of the clip area, which matches the
			// mouse hit area when the whole form is painted.
			rbutton.Y = e.ClipRectangle.Height - 4 - rbutton.Height;
			using (Pen p = new Pen(downbuttonColor))
			{
				if (downbuttonstate == ScrollButtonState.Pressed)
					using (Brush brush = new SolidBrush(MenuColors.MenuBackHighlighted))
						e.Graphics.FillRectangle(brush, rbutton);
				if (downbuttonstate != ScrollButtonState.Normal)
					e.Graphics.DrawRectangle(p, rbutton);
				Point p1, p2, p3;
				p1 = new Point(rbutton.X + rbutton.Width / 2, rbutton.Y + 6);
				p2 = new Point(rbutton.X + rbutton.Width / 2 - 4, rbutton.Y + 2);
				p3 = new Point(rbutton.X + rbutton.Width / 2 + 4, rbutton.Y + 2);
				using (Brush pb = new SolidBrush(downbuttonColor))
				using (GraphicsPath triPath = new GraphicsPath())
				{
					triPath.AddLines(new Point[] { p2, p1, p3 });
					e.Graphics.FillPath(pb, triPath);
				}
			}
		}

		/// <summary>
		/// Hovered and Normal share ControlDark; only the pressed and disabled colours differ.
		/// </summary>
		private Color GetButtonColor(ScrollButtonState state)
		{
			Color color;
			switch (state)
			{
				case ScrollButtonState.Pressed:
					color = MenuColors.MenuBorderHighlighted;
					break;
				case ScrollButtonState.Disabled:
					color = MenuColors.MenuBorderSeparatorLight;
					break;
				default:
					color = SystemColors.ControlDark;
					break;
			}
			return color;
		}

		/// <summary>
		/// Clears to the selected background. With fullGradient, the gradient covers the whole area
		/// and the plain background is painted from SideGradientSize rightward. Otherwise a clip
		/// area starting at x 24 or less gets only the gradient, and any other gets only the plain
		/// background.
		/// </summary>
		private void DrawBackground(PaintEventArgs e, bool fullGradient)
		{
			Rectangle boundingRectangle = e.ClipRectangle;
			Graphics g = e.Graphics;
			using (LinearGradientBrush gradientSideBrush = new LinearGradientBrush(new Point(0, 0), new Point(SideGradientSize, 0),
					MenuColors.MenuGradientStart, MenuColors.MenuGradientEnd))
			using (Brush backBrush = new SolidBrush(MenuColors.MenuBackNotSelected))
			{
				g.Clear(MenuColors.MenuBackSelected);
				if (fullGradient)
				{
					g.FillRectangle(gradientSideBrush, boundingRectangle);
					boundingRectangle.X = SideGradientSize;
					g.FillRectangle(backBrush, boundingRectangle);
				}
				else if (boundingRectangle.X <= 24)
				{
					g.FillRectangle(gradientSideBrush, boundingRectangle);
				}
				else
				{
					g.FillRectangle(backBrush, boundingRectangle);
				}
			}
		}
		/// <summary>
		/// Clears the desired-height cache and zeroes the size so the new layout grows from
		/// nothing; a control-only menu skips the rows and shows just the command's control.
		/// </summary>
		public void PrepareLayout()
		{
			this.desiredHeight = -1;
			this.Size = new Size(0, 0);
			if (!DisplaySubControlOnly)
			{
				LayoutMenu();
			}
			else
			{
				RawLayout();
			}
		}
		/// <summary>
		/// Recomputes the row layout and repaints; unlike PrepareLayout it does not reset the size
		/// first and always lays out rows.
		/// </summary>
		public void RecalcItemLocation()
		{
			this.desiredHeight = -1;
			LayoutMenu();
			Invalidate();
		}
		bool HasTitle
		{
			get
			{
				return !string.IsNullOrEmpty(this.Title);
			}
		}
		/// <summary>
		/// Performs a selection on an item.
		/// </summary>
		/// <param name="item">The item to select.</param>
		public void Select(IContextMenuItem item)
		{
			this.SelectItem(item);
		}
		/// <summary>
		/// Gets an item for the associated menu.
		/// </summary>
		/// <param name="id">The id of the item to retrieve.</param>
		/// <returns>The item.</returns>
		public IContextMenuItem GetItem(int id)
		{
			IContextMenuItem result;
			mapMenuItem.TryGetValue(id, out result);
			return result;
		}
		protected override void OnPaint(PaintEventArgs e)
		{
			// A control-only menu paints nothing itself; only the hosted panel is shown.
			if (DisplaySubControlOnly)
				return;

			this.DrawBackground(e, true);
			Point position = new Point(0, 0);
			if (HasTitle)
			{
				Graphics g = e.Graphics;
				// The title strip covers the area right of the row column and is 19 pixels high,
				// with the title centred across it and around y 10; position moves to 19 so the
				// divider starts below it.
				Rectangle r = new Rectangle(this.menuWidth - 1, 0, this.Width - menuWidth, 19);
				using (Pen p = new Pen(MenuColors.MenuBorderSelected))
				using (Brush tbackBrush = new SolidBrush(System.Drawing.SystemColors.Control))
				{
					g.FillRectangle(tbackBrush, r);
					g.DrawRectangle(p, r);
					g.DrawLine(System.Drawing.SystemPens.Control, new Point(menuWidth, 19), new Point(Width - 1, 19));
				}
					
				Brush titleBrush = new SolidBrush(System.Drawing.SystemColors.ControlText);
				using (titleBrush)
				{
					Font boldFont = new Font(Font, FontStyle.Bold);
					SizeF size = g.MeasureString(Title, boldFont);
					g.DrawString(Title, boldFont, titleBrush, new PointF(menuWidth + r.Width / 2 - size.Width / 2, 10 - size.Height / 2));
					position.Y += 19;
					boldFont.Dispose();
				}
			}
			if (this.ShouldDrawScrollButtons)
			{
				if (this.scrollOffset == 0)
					this.upbuttonstate = ScrollButtonState.Disabled;
				if (this.scrollOffset == menuitems.Count - FixedSize)
					this.downbuttonstate = ScrollButtonState.Disabled;
				DrawButtons(e);
			}
			// The divider is drawn before the rows, so rows paint over it where they overlap.
			if (selecteditem != null)
				DrawV1Highlight(e, selecteditem, position);

			bool hasItems = false;
			// As in LayoutMenu, the separator is only drawn when a hosted control exists; starting
			// as already drawn turns it off otherwise.
			bool separatorDrawn = controlCache.Count == 0;
			foreach (IContextMenuItem t in menuitems)
			{
				if (!t.Visible)
					continue;
				hasItems |= !t.AfterSeparator;
				if (hasItems && !separatorDrawn && t.AfterSeparator)
				{
					separatorDrawn = DrawV1MenuItem(e, separatorDrawn, t);
				}
				// Each row paints in its own rectangle at x 2 with the clip narrowed to it, and
				// the graphics state is restored afterwards; rows outside the clip area are
				// skipped.
				Rectangle rect = new Rectangle(2, t.Location.Y, t.Width, t.Height);
				Rectangle clipRectangleT = e.ClipRectangle;
				if (clipRectangleT.IntersectsWith(rect))
				{
					GraphicsState state = e.Graphics.Save();
					e.Graphics.SetClip(rect);
					t.OnPaint(new PaintEventArgs(e.Graphics, rect));
					e.Graphics.Restore(state);
				}
			}
			Pen borderPen = new Pen(MenuColors.MenuBorderSelected);
			using (borderPen)
			{
				// The border is drawn one pixel inside the clip area's right and bottom edges so
				// it stays visible.
				Rectangle rectangle = e.ClipRectangle;
				rectangle.Width -= 1;
				rectangle.Height -= 1;
				e.Graphics.DrawRectangle(borderPen, rectangle);
			}
		}
		#endregion
		public string Title
		{
			get
			{
				return title;
			}
			set
			{
				title = value;
			}
		}
		/// <summary>
		/// Gets a value indicating if the context menu is a control only context menu.
		/// </summary>
		public bool DisplaySubControlOnly
		{
			// True when the command names a control type and has no sub items; then row layout,
			// row painting and mouse handling are skipped.
			get
			{
				return this.Command != null && !string.IsNullOrEmpty(this.Command.ControlTypeName) &&
					!this.Command.HasMenuSubItems;
			}
		}
		/// <summary>
		/// Creates the control for a type name once and caches it. The resolved name is split at
		/// commas into type and assembly name, and the assembly comes from the shared cache or from
		/// a loaded assembly of that name in the IMenuControl assembly's directory. The control
		/// gets this menu, its RequiredSize, the owner and any item ID, and the form grows to at
		/// least its size.
		/// </summary>
		private void CreateMenuControl(string controlTypeName, IContextMenuItem itemsource)
		{
			if (string.IsNullOrEmpty(controlTypeName))
			{
				return;
			}
			if (controlCache.ContainsKey(controlTypeName))
			{
				return;
			}

			string controlName = AssemblyAuthorizer.ResolveControlType(controlTypeName);
			string[] controlParts = controlName.Split(new char[] { ',' });
			// Part 0 is the type name and part 1 the assembly name, trimmed of the space after the
			// comma.
			controlParts[1] = controlParts[1].Trim();
			Assembly targetAssembly = null;
			if (assemblies.ContainsKey(controlParts[1]))
			{
				targetAssembly = assemblies[controlParts[1]];
			}
			else
			{
				Assembly[] loadedAssemblies = AppDomain.CurrentDomain.GetAssemblies();
				string dir = Path.GetDirectoryName(typeof(IMenuControl).Assembly.Location);
				foreach (Assembly tas in loadedAssemblies)
				{
					if (tas.GetName().Name == controlParts[1])
					{
						if (Path.GetDirectoryName(tas.Location) == dir)
						{
							targetAssembly = tas;
							assemblies[controlParts[1]] = targetAssembly;
							break;
						}
					}
				}
			}
			Type controlType = targetAssembly.GetType(controlParts[0]);
			IMenuControl result = (IMenuControl)Activator.CreateInstance(controlType);
			if (result == null)
				return;
			result.ContextMenu = this;
			((Control)result).Size = result.RequiredSize;
			result.Owner = owner;

			if (itemsource != null)
				result.CommandId = itemsource.ID;
			
			this.Height = Math.Max(((Control)result).Height, this.Height);
			this.Width = Math.Max(((Control)result).Width, this.Width);

			// add to collection of created menus
			controlCache.Add(controlTypeName, result);
		}
		/// <summary>
		/// Shared by all menus, so an assembly found once is reused without searching the loaded
		/// assemblies again.
		/// </summary>
		private static ThreadSafeDictionary<string, Assembly> assemblies = new ThreadSafeDictionary<string, Assembly>();

		/// <summary>
		/// Gets and sets the menu context.
		/// </summary>
		public object MenuContext
		{
			get
			{
				return menuContext;
			}
			set
			{
				menuContext = value;
			}
		}
		/// <summary>
		/// Gets and sets the command.
		/// </summary>
		public ICommand Command
		{
			get
			{
				return command;
			}
			set
			{
				command = value;
				// Setting a command repaints the form.
				this.Invalidate(this.Bounds);
			}
		}
		/// <summary>
		/// Gets and sets the number of elements displayed in the menu. A negative value means no limit.
		/// </summary>
		public int FixedSize
		{
			get
			{
				return fixedSize;
			}
			set
			{
				fixedSize = value;
			}
		}
		/// <summary>
		/// Control-only layout: builds the command's control with no item and shows it under the
		/// command's own ID.
		/// </summary>
		private void RawLayout()
		{
			this.CreateMenuControl(this.Command.ControlTypeName, null);
			this.PlaceAndSizeMenuItems(this.Command.ControlTypeName, this.Command.ID, null);
		}
	}
}
