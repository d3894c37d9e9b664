namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// What kind of element a hit test found.
	/// </summary>
	public enum HitType {
		/// <summary>A category of a category bar or one of its items.</summary>
		Category
	}

	/// <summary>
	/// An element that a hit test on a control can return.
	/// </summary>
	public interface IHitTestElement {
		HitType HitType { get; }

		/// <summary>Data the host passes on with the hit, or null.</summary>
		object ContextData { get; }
	}

	/// <summary>
	/// Texts a user interface object gives for its host.
	/// </summary>
	public enum UIString {
		/// <summary>The title shown for the object.</summary>
		D_TITLE,
		/// <summary>The text that identifies the object in a link.</summary>
		D_LINK,
		/// <summary>The text of the command the object stands for.</summary>
		Command,
		/// <summary>The reference of the object within its list.</summary>
		Reference
	}

	/// <summary>
	/// Values a user interface object gives for its host.
	/// </summary>
	public enum UIValue {
		/// <summary>The link (SysaVo.WinForms.Link) attached to the object.</summary>
		D_LINK,
		/// <summary>The extension of the control that owns the object.</summary>
		P_OWNEREXT,
		/// <summary>The editor of the object; for an item, its link.</summary>
		Editor,
		/// <summary>What the context menu of the object is built from.</summary>
		ContextMenu
	}

	/// <summary>
	/// An element of a control (a category, an item) that takes part in commands, links and hit
	/// tests of its host.
	/// </summary>
	public interface IUIObject : IHitTestElement {
		/// <summary>The ID of the command menu of the object, -1 for none.</summary>
		int GetCommandMenu();

		/// <summary>Runs a command on the object; handled is set when the object ran it.</summary>
		void OnCommandEvent(object sender, CommandsEventArgs e, ref bool handled);

		/// <summary>The requested text, or null when the object has none.</summary>
		string GetString(UIString what);

		/// <summary>The requested value, or null when the object has none.</summary>
		object GetValue(UIValue what);

		/// <summary>Whether the object tracks the mouse itself at the given hit and item.</summary>
		bool MouseTrack(int hit, int item);
	}
}
