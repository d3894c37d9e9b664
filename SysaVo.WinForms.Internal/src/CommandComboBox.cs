/*
 * Shows a run of commands from an ICommandCollection as rows of an owner-drawn combo box.
 * ReadCommandInfo fills Items with boxed command indices and selects the checked command. The draw
 * and measure overrides unbox each index, look the command up again and pass painting to the
 * collection's Painter with list-style flags.
 */
namespace SysaVo.WinForms.Internal {
    using System;
    using System.Windows.Forms;

    public sealed class CommandComboBox : ComboBox {
        private ICommandCollection commands;
        public CommandComboBox(ICommandCollection cmds) {
            this.DrawMode = DrawMode.OwnerDrawFixed;
            this.commands = cmds;
        }
        
        /// <summary>
        /// Adds consecutive command indices from nCommand onward; nCmdParent is not read. With
        /// nCmds of -1 it continues while commands belong to a group and stops at a null command, a
        /// non-group command or a second group head, so only the first item may be a head.
        /// Otherwise exactly nCmds items are added; the count is checked only after an add, so 0
        /// still adds one. For nCommand 10 and nCmds 3 the items are 10, 11 and 12.
        /// </summary>
        public void ReadCommandInfo(int nCmdParent, int nCommand, int nCmds) {
            int i = 0;
            ObjectCollection coll = this.Items;
            for (; ; ) {
                ICommand cmd = this.commands.GetCommandFromIndex(nCommand);
                if ((nCmds == -1)) {
                    if (cmd == null) {
                        return;
                    }
                    if ((cmd.Style & CommandStyles.Group) == 0) {
                        return;
                    }
                    if (((cmd.Style & CommandStyles.GroupHead) == CommandStyles.GroupHead) 
                                && (i != 0)) {
                        return;
                    }
                }
                // Items hold int command indices rather than commands, which the draw and measure
                // overrides depend on when they unbox them.
                int idx = coll.Add(nCommand);
                if (cmd.Checked) {
                    // When several commands are checked, each one moves the selection, so the last
                    // checked one stays selected.
                    this.SelectedIndex = idx;
                }
                nCommand++;
                i++;
                if ((nCmds != -1) 
                            && (i >= nCmds)) {
                    return;
                }
            }
        }
        
        protected override void OnDrawItem(DrawItemEventArgs ev) {
            int nIndex = ev.Index;
            // An index of -1 means there is no item to draw, so nothing is painted.
            if ((nIndex == -1)) {
                return;
            }
            int nCmd = ((int)(this.Items[nIndex]));
            ICommand cmd = this.commands.GetCommandFromIndex(nCmd);
            CommandPaintFlags flags = (CommandPaintFlags.List | (CommandPaintFlags.NoSelector | (CommandPaintFlags.NoCheck | (CommandPaintFlags.Text | CommandPaintFlags.Combo))));
            // ComboEdit tells the painter it is drawing the edit field instead of a row in the
            // drop-down list.
            if ((ev.State & DrawItemState.ComboBoxEdit) != 0) {
                flags = (flags | CommandPaintFlags.ComboEdit);
            }
            this.commands.Painter.OnDrawItem(this.commands, ComboPainter.CreateDrawItemArgs(ev, null, nCmd), flags, cmd, nCmd);
        }
        
        protected override void OnMeasureItem(MeasureItemEventArgs ev) {
            int nIndex = ev.Index;
            if (nIndex == -1) {
                return;
            }
            int nCmd = ((int)(this.Items[nIndex]));
            ICommand cmd = this.commands.GetCommandFromIndex(nCmd);
            // Measuring uses the drawing flags without Combo and never adds ComboEdit.
            this.commands.Painter.OnMeasureItem(this.commands, ComboPainter.CreateMeasureItemArgs(ev, null, nCmd, ev.Index), (CommandPaintFlags.List | (CommandPaintFlags.NoSelector | (CommandPaintFlags.NoCheck | CommandPaintFlags.Text))), cmd, nCmd);
        }
    }
}
