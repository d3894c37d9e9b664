/*
 * Checks that choosing an entry in a command menu reaches the handler given to ShowMenu with that
 * entry's command ID. The test builds a collection in which one parent command lists two
 * sub-command IDs, opens the parent's menu under a button on a shown form, finds the opened menu
 * through ContextMenu.GetMenu, clicks one entry and closes the menu before asserting.
 */
using System.Drawing;
using System.Windows.Forms;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using Xunit;
using ContextMenu = SysaVo.WinForms.Internal.ContextMenu;

namespace SysaVo.WinForms.Internal.Tests
{
    public class CommandTests
    {
        [Fact]
        public void MenuSelectionRaisesEventWithCommandId()
        {
            CommandCollection commands = new CommandCollection();
            Command view = new Command(100, "View");
            commands.Add(view);
            commands.Add(new Command(101, "Zoom in"));
            commands.Add(new Command(102, "Zoom out"));
            // The parent refers to its sub-commands by ID, and those IDs are commands added to the
            // same collection above.
            view.SubCommands.Add(101);
            view.SubCommands.Add(102);

            using (Form form = new Form())
            {
                Button button = new Button();
                form.Controls.Add(button);
                form.Show();

                // -1 is no command ID here, so if the click never reaches the handler the
                // assertion fails.
                int chosen = -1;
                ICommandUI ui = new CommandUI();
                ui.ShowMenu(button, new Point(0, button.Height), commands, view,
                    delegate(object sender, CommandsEventArgs e) { chosen = e.nID; },
                    0, null, null, null, null, null);

                ContextMenu menu = ContextMenu.GetMenu(button, false);
                IContextMenuItem item = menu.GetItem(102);
                // The click point is one pixel inside the item's top-left corner, so it lands on
                // the item itself.
                item.OnClick(new MouseEventArgs(MouseButtons.Left, 1, item.Location.X + 1, item.Location.Y + 1, 0));
                menu.Close();

                Assert.Equal(102, chosen);
            }
        }
    }
}
