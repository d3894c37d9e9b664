using System;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// How a command and its sub-commands are shown.
	/// </summary>
	[Flags]
	public enum CommandStyles {
		/// <summary>The command belongs to a group of consecutive commands (one combo box).</summary>
		Group = 0x0001,
		/// <summary>The first command of a group; includes Group.</summary>
		GroupHead = 0x0003,
		/// <summary>The menu entries are measured and painted for the parent command.</summary>
		OwnerDraw = 0x0004,
		/// <summary>The sub-commands are shown as a grid of images.</summary>
		PreferImage = 0x0008,
		/// <summary>A sub-command with a single sub-command of its own is shown as that one.</summary>
		SmartList = 0x0010,
		/// <summary>The sub-command list holds positions, not command IDs.</summary>
		VirtualList = 0x0020
	}

	/// <summary>
	/// What the command painter draws for one entry.
	/// </summary>
	[Flags]
	public enum CommandPaintFlags {
		Text = 0x0001,
		List = 0x0002,
		MenuBar = 0x0004,
		/// <summary>No check mark column.</summary>
		NoCheck = 0x0008,
		/// <summary>No image column.</summary>
		NoImage = 0x0010,
		/// <summary>No frame around the selected entry.</summary>
		NoSelector = 0x0020,
		/// <summary>The selected entry is not highlighted.</summary>
		NoListSel = 0x0040,
		/// <summary>The entry sits in a combo box.</summary>
		Combo = 0x0080,
		/// <summary>The entry is the edit part of a combo box.</summary>
		ComboEdit = 0x0100,
		/// <summary>The text is indented by one column.</summary>
		IndentText = 0x0200,
		/// <summary>Entries are fixed-size image cells.</summary>
		MenuFixes = 0x0400
	}

	[Flags]
	public enum CommandMenuFlags {
		/// <summary>The handler is called with the pushed item number (see ProcessPush).</summary>
		ExternalHandler = 0x0001
	}

	/// <summary>
	/// The state of a command or of a painted command entry.
	/// </summary>
	[Flags]
	public enum CommandStates {
		Selected = 0x0001,
		Focus = 0x0002,
		/// <summary>The sub-command list changed.</summary>
		DirtyList = 0x0004
	}

	/// <summary>
	/// Notifications sent to a setup handler through CommandsEventArgs.nNotify.
	/// </summary>
	public enum CommandEventNotify {
		/// <summary>Asks for the columns and rows of an image grid, returned in size.</summary>
		GetSelectorLayout = 1
	}

	/// <summary>
	/// State of a drawn entry. The values match System.Windows.Forms.DrawItemState, so that state
	/// converts directly.
	/// </summary>
	[Flags]
	public enum DrawItemCmdState {
		None = 0,
		Selected = 0x0001,
		/// <summary>The pointer is over the entry (DrawItemState.HotLight).</summary>
		Highlighted = 0x0040
	}

	/// <summary>
	/// Highlight of a painted command.
	/// </summary>
	[Flags]
	public enum HiliteFlags {
		/// <summary>Normal highlight, as under the pointer.</summary>
		Standard = 0x0001,
		/// <summary>Highlight of a focused or pressed command.</summary>
		On = 0x0002,
		/// <summary>No highlight; the background is painted plain.</summary>
		Off = 0x0004
	}

	/// <summary>
	/// The image drawn at the right of a menu entry.
	/// </summary>
	public enum MenuItemRightImageMode {
		None
	}
}
