/*
 * Shows command menus and embedded drop-down forms for WinForms controls. ShowMenu builds a
 * ContextMenu through CreateMenu, places it in screen coordinates relative to the source control,
 * lays it out, lets the caller act on it through itemClear, then shows it and attaches menuClosed.
 * CreateMenu fills the menu from the command and routes the owner form's moves and clicks, and the
 * source control's clicks, to the menu. The remaining members report the system menu font and
 * check size.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal {
	public sealed class CommandUI : ICommandUI {
		void ICommandUI.ShowMenu(
			Object objSource, Point pntWhere, ICommandCollection cmdBar, ICommand cmd,
			CommandEventHandler handler, CommandMenuFlags flags, CommandEventHandler handlerSetup,
			ICommandContext context, EventHandler itemClear, EventHandler menuClosed, String title) {
			// With no context passed, the source serves as the context if it implements
			// ICommandContext; otherwise null is passed on.
			if (context == null)
				context = objSource as ICommandContext;
			ContextMenu menu = CreateMenu(objSource, cmdBar, cmd, handler, flags, handlerSetup, context, title);
			// force menu PrepareLayout up for sizing
			menu.Location = (objSource as Control).PointToScreen(pntWhere);
			menu.PrepareLayout();
			// itemClear runs after layout but before Show, with the menu as sender.
			if (itemClear != null)
				itemClear(menu, EventArgs.Empty);
			menu.Show(objSource as Control);
			menu.Closed += menuClosed;
		}

		void ICommandUI.ShowDropDownForm(Object objSource, Point pntWhere, Rectangle rcContent, Object objEmbed) {
			if (objEmbed != null) {
				// objEmbed must be a Form and objSource a Control, or the casts throw; a null objEmbed shows
				// nothing.
				Form frmEmbed = (Form)objEmbed;
				Control ctControl = (Control)objSource;
				frmEmbed.Location = ctControl.PointToScreen(pntWhere);
				// Only the Size of rcContent is used; the new tool window without a control box
				// becomes the owner of frmEmbed through Show(owner).
				Form frmPopup = new Form();
				frmPopup.ControlBox = false;
				frmPopup.FormBorderStyle = FormBorderStyle.FixedToolWindow;
				frmPopup.Size = rcContent.Size;
				frmEmbed.Show(frmPopup);
			}
		}

		Font ICommandUI.MenuFont {
			get {
				return SystemInformation.MenuFont;
			}
		}

		Size ICommandUI.MenuCheckSize {
			get {
				return SystemInformation.MenuCheckSize;
			}
		}

		bool ICommandUI.IsClient {
			get {
				return true;
			}
		}

		public static ContextMenu CreateMenu(
			Object objSource, ICommandCollection cmdBar, ICommand cmd,
			CommandEventHandler handler, CommandMenuFlags flags, CommandEventHandler handlerSetup,
			ICommandContext context, String title) {
			ContextMenu menu = ContextMenu.GetMenu(objSource);
			menu.FixedSize = cmd.FixedMenuSize;
			menu.Command = cmd;
			menu.Title = title;
			menu.MenuContext = context;
			CommandMenuItem.SyncSystemPainter(cmdBar, cmd.Style);
			// Only the ExternalHandler bit of flags is read here, reduced to a bool.
			cmd.FillMenuSubItems(cmdBar, menu.MenuItems, handler, (flags & CommandMenuFlags.ExternalHandler) != 0, handlerSetup, context);
			// The source control must belong to a form, or FindForm returns null and the
			// subscription throws.
			Form f = ((Control)objSource).FindForm();
			f.MouseClick += menu.OnOwnerMouseClick;
			f.Move += menu.OnOwnerFormMove;
			((Control)objSource).MouseClick += menu.OnOwnerMouseClick;
			return menu;
		}
	}
}
