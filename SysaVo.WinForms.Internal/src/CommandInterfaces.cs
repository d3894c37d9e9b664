using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Receives the events of a command: a selection from a menu or picker, or a setup request such
	/// as GetSelectorLayout.
	/// </summary>
	public delegate void CommandEventHandler(object sender, CommandsEventArgs e);

	/// <summary>
	/// One command as the menus, pickers and combo boxes see it.
	/// </summary>
	public interface ICommand {
		int ID { get; }
		string Text { get; }
		string AlternateText { get; }
		int ImageIndex { get; }
		CommandStyles Style { get; }
		bool Checked { get; }
		bool Enabled { get; }
		bool Visible { get; }
		/// <summary>Type of the option panel shown beside the menu, "type, assembly"; empty for none.</summary>
		string ControlTypeName { get; }
		/// <summary>Number of menu rows shown before scroll buttons appear; negative for no limit.</summary>
		int FixedMenuSize { get; }
		bool HasMenuSubItems { get; }
		/// <summary>ID of the entry whose option panel is shown, -1 for none.</summary>
		int SelectedItemIndex { get; set; }
		ISubCommandList SubCommands { get; }

		/// <summary>
		/// Adds one menu item per visible, enabled sub-command to items.
		/// </summary>
		void FillMenuSubItems(ICommandCollection cmds, IList<IContextMenuItem> items, CommandEventHandler handler,
			bool bExternalHandler, CommandEventHandler handlerSetup, ICommandContext context);
	}

	/// <summary>
	/// The child command IDs of one command, in menu order; -1 marks an empty slot.
	/// </summary>
	public interface ISubCommandList {
		int Count { get; }
		int this[int n] { get; }
		int SelectedIndex { get; set; }
	}

	/// <summary>
	/// A set of commands addressed by index (position) or by ID, with the painter that draws them.
	/// </summary>
	public interface ICommandCollection {
		CommandPainter Painter { get; }
		/// <summary>The command at an index, or null when the index is out of range.</summary>
		ICommand GetCommandFromIndex(int nIndex);
		/// <summary>The index of the command with an ID, or -1 when there is none.</summary>
		int GetCommandIndexFromID(int nID);
		/// <summary>
		/// Works out the item number that a menu entry passes to an external handler, and its
		/// length.
		/// </summary>
		int ProcessPush(CommandMenuItem item, int nID, ICommand cmd, out int len);
		/// <summary>
		/// Pushes a command from a control: a command with sub-commands or an option panel opens
		/// its menu at pt, any other command is raised at once.
		/// </summary>
		void PushCommand(object source, int nCmd, ICommand cmd, Point pt, Rectangle rcSource,
			CommandEventHandler handler, CommandMenuFlags flags, CommandEventHandler handlerSetup, ICommandContext context);
		/// <summary>
		/// Raises a command chosen from a menu that has no handler of its own.
		/// </summary>
		void PushCommand(object source, int nID, ICommand cmd, bool bFromMenu, ICommandContext context);
	}

	/// <summary>
	/// Shows command menus and drop-down forms.
	/// </summary>
	public interface ICommandUI {
		void ShowMenu(Object objSource, Point pntWhere, ICommandCollection cmdBar, ICommand cmd,
			CommandEventHandler handler, CommandMenuFlags flags, CommandEventHandler handlerSetup,
			ICommandContext context, EventHandler itemClear, EventHandler menuClosed, String title);
		void ShowDropDownForm(Object objSource, Point pntWhere, Rectangle rcContent, Object objEmbed);
		Font MenuFont { get; }
		Size MenuCheckSize { get; }
		bool IsClient { get; }
	}

	/// <summary>
	/// The object a command menu was opened for. It names its context menu and handles the commands
	/// chosen from it.
	/// </summary>
	public interface ICommandContext {
		/// <summary>The ID of the context menu command, or -1 for none; title gets the menu title.</summary>
		int GetCommandMenu(out string title);
		/// <summary>Handles a command; handled is set to true when the event was dealt with.</summary>
		void OnCommandEvent(object sender, CommandsEventArgs e, ref bool handled);
	}

	/// <summary>
	/// One entry of a ContextMenu (the members of CommandMenuItem).
	/// </summary>
	public interface IContextMenuItem {
		int ID { get; }
		ICommand Command { get; }
		string ControlTypeName { get; }
		string Text { get; }
		string AlternateText { get; }
		int ImageIndex { get; }
		bool Checked { get; }
		int Index { get; set; }
		Font Font { get; set; }
		bool AfterSeparator { get; }
		bool DrawSeparator { get; set; }
		bool CloseOnClick { get; set; }
		bool ForceList { get; set; }
		MenuItemRightImageMode RightImageMode { get; }
		Image RightImageStrip { get; }
		Size RightImageSize { get; }
		Point Location { get; set; }
		int Width { get; set; }
		int Height { get; set; }
		bool Visible { get; set; }
		bool Selected { get; set; }
		DrawItemCmdState State { get; set; }
		ContextMenu Menu { get; set; }
		void OnClick(MouseEventArgs e);
		void OnPaint(PaintEventArgs e);
	}

	/// <summary>
	/// An option panel (a UserControl) that a ContextMenu shows beside its entries.
	/// </summary>
	public interface IMenuControl {
		ContextMenu ContextMenu { get; set; }
		object Owner { get; set; }
		int CommandId { get; set; }
		IContextMenuItem MenuItem { get; set; }
		Size RequiredSize { get; }
		bool HasDependantWindows { get; }
		void InitializeSubControls();
		void Reset();
		bool ShouldShow(object context);
		void LoadContext(object context);
		void SetLocation(Point location);
		void OnClosed(EventArgs e);
	}
}
