/*
 * Builds one menu entry per slot of a parent command's sub-command list and routes its measuring,
 * painting and clicks back to the command collection. GetItems creates a single CommandMenuState
 * for the menu, lays the sub-commands out as a grid of slots, builds a CommandMenuItem per kept
 * slot and measures it at once. Each item then paints through the collection's Painter. A click
 * goes either to the menu's handler or to the collection's PushCommand, depending on whether a
 * handler was supplied. The layout fields (Location, Width, Height, State, Font, Menu) are plain
 * storage filled by whoever hosts the items.
 */
namespace SysaVo.WinForms.Internal {
    using System.Collections.Generic;
    using System.Drawing;
    using System.Windows.Forms;
    
    
    public sealed class CommandMenuItem : IContextMenuItem {
        
        /// <summary>
        /// Shared by every item built in the same GetItems call, so styles, flags, handlers and
        /// context are the same for all of them.
        /// </summary>
        private CommandMenuState menuState;
        
        private int indent;
        
        private ICommand command;
        
        /// <summary>
        /// Holds a command index in the collection, the raw sub-list value for virtual lists, or -1
        /// for an empty slot.
        /// </summary>
        private int id;
        
        private System.Drawing.Point location = new System.Drawing.Point(0, 0);
        
        private int width = 0;
        
        private int height = 0;
        
        private DrawItemCmdState drawState;
        
        private System.Drawing.Font font = null;
        
        private int index;
        
        private ContextMenu menu;
        
        private bool drawSeparator = false;
        
        private bool visible = false;
        
        private bool closeOnClick = false;
        
        private bool selected = false;
        
        private bool forceList = false;
        
        public System.Drawing.Point Location {
            get {
                return this.location;
            }
            set {
                this.location = value;
            }
        }
        
        public int Width {
            get {
                return this.width;
            }
            set {
                this.width = value;
            }
        }
        
        public int Height {
            get {
                return this.height;
            }
            set {
                this.height = value;
            }
        }
        
        public DrawItemCmdState State {
            get {
                return this.drawState;
            }
            set {
                this.drawState = value;
            }
        }
        
        public System.Drawing.Font Font {
            get {
                return this.font;
            }
            set {
                this.font = value;
            }
        }
        
        public int Index {
            get {
                return this.index;
            }
            set {
                this.index = value;
            }
        }
        
        /// <summary>
        /// Passing -1 makes an empty slot with no command. For a virtual list the id is the raw
        /// value and the command is the parent. A supplied cmd means nCmd is already an index; with
        /// a null cmd nCmd is treated as a command ID and turned into an index.
        /// </summary>
        internal CommandMenuItem(ICommandCollection cmds, CommandMenuState menuState, ICommand cmd, int nCmd) {
            this.menuState = menuState;
            if ((nCmd == -1)) {
                this.id = -1;
            }
            else {
                if (((menuState.styles & CommandStyles.VirtualList) 
                            != 0)) {
                    this.id = nCmd;
                    this.command = menuState.parentCommand;
                }
                else {
                    if ((cmd != null)) {
                        this.id = nCmd;
                        this.command = cmd;
                    }
                    else {
                        this.id = cmds.GetCommandIndexFromID(nCmd);
                        this.command = cmds.GetCommandFromIndex(this.id);
                    }
                }
            }
            // AfterSeparator is true when the command's ControlTypeName is empty, and also for
            // empty slots, whose ControlTypeName is string.Empty.
            this.CloseOnClick = this.AfterSeparator;
        }
        
        /// <summary>
        /// When menuItems is null, items are still built and measured but then discarded.
        /// </summary>
        public static void GetItems(ICommandCollection cmds, ICommand cmdParent, System.Collections.Generic.IList<IContextMenuItem> menuItems, CommandEventHandler handler, bool bExternalHandler, CommandEventHandler handlerSetup, ICommandContext context) {
            int nItem = 0;
            CommandMenuState menuState = new CommandMenuState(cmds, cmdParent, handler, bExternalHandler, handlerSetup, context);
            int column = 0;
            ISubCommandList cmdList = menuState.parentCommand.SubCommands;
            int count = cmdList.Count;
            int nColumns;
            int nRows;
            // Without PreferImage all sub-commands form one row; for example, five sub-commands
            // give 5 columns by 1 row and 5 slots.
            if (((menuState.styles & CommandStyles.PreferImage) 
                        == 0)) {
                nColumns = count;
                nRows = 1;
            }
            else {
                // The setup handler may report a grid size through a GetSelectorLayout
                // notification; an empty size falls back to near-square factors of the count.
                CommandsEventArgs args = new CommandsEventArgs(menuState.parentCommand.ID, -1);
                args.nNotify = CommandEventNotify.GetSelectorLayout;
                if ((handlerSetup != null)) {
                    handlerSetup(null, args);
                }
                if (!args.size.IsEmpty) {
                    nColumns = args.size.Width;
                    nRows = args.size.Height;
                }
                else {
                    ComboPainter.GetNearSquareFactors(count, out nColumns, out nRows);
                }
            }
            bool bLastEmpty = false;
            // The grid can hold more slots than there are sub-commands; the extra slots read as -1
            // and become empty entries.
            int nMaxItems = (nColumns * nRows);
            // A 1x1 bitmap supplies a Graphics for measuring when no control is drawing yet.
            System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(1, 1);
            System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(bitmap);
            for (nItem = 0; (nItem < nMaxItems); nItem++) {
                int nSubCmd = (nItem < count) ? cmdList[nItem] : -1;
                ICommand cmd;
                int nCmd;
                if (((nSubCmd == -1) 
                            || ((menuState.styles & CommandStyles.VirtualList) != 0))) {
                    cmd = null;
                    nCmd = nSubCmd;
                }
                else {
                    nCmd = cmds.GetCommandIndexFromID(nSubCmd);
                    cmd = cmds.GetCommandFromIndex(nCmd);
                    // A smart list with exactly one child is replaced by that child's value, and
                    // cmd is nulled so the constructor resolves it as an ID.
                    if ((((cmd.Style & CommandStyles.SmartList) != 0) 
                                && (cmd.SubCommands.Count == 1))) {
                        nCmd = cmd.SubCommands[0];
                        cmd = null;
                    }
                }
                if ((cmd != null)) {
                    // Hidden or disabled commands get no entry, but their slot number is still
                    // consumed, so Index values can have gaps.
                    if ((!cmd.Visible || !cmd.Enabled)) {
                        continue;
                    }
                }
                else {
                    // Runs of empty slots collapse to one entry. Skipped hidden commands do not
                    // reset the flag, so an empty slot, a hidden command and another empty slot
                    // also collapse to one.
                    if ((bLastEmpty && (nCmd == -1))) {
                        continue;
                    }
                }
                bLastEmpty = (nCmd == -1);
                CommandMenuItem cmi = new CommandMenuItem(cmds, menuState, cmd, nCmd);
                // Index must be set before MeasureItem, because measuring passes it to the
                // painter.
                cmi.Index = nItem;
                cmi.indent = column;
                cmi.MeasureItem(graphics);
                if ((menuItems != null)) {
                    menuItems.Add(cmi);
                }
            }
            bitmap.Dispose();
        }
        
        internal static void SyncSystemPainter(ICommandCollection cmds, CommandStyles style) {
            cmds.Painter.SyncSystem(true, style);
        }
        
        /// <summary>
        /// Owner-drawn menus, including every virtual list, measure against the parent command and
        /// its ID rather than the item's own.
        /// </summary>
        public void GetCommandAndID(out ICommand cmd, out int nID) {
            if (this.menuState.ownerDraw) {
                cmd = this.menuState.parentCommand;
                nID = this.menuState.commandId;
            }
            else {
                cmd = this.command;
                nID = this.id;
            }
        }
        
        public void OnClick(MouseEventArgs e) {
            int nID = this.id;
            if (((this.menuState.styles & CommandStyles.VirtualList) 
                        != 0)) {
                // Virtual-list ids are negated before being pushed, so raw value 3 is sent as -3;
                // the internal-handler event below still gets the unnegated id.
                nID = -nID;
            }
            if ((this.menuState.handler != null)) {
                // With a handler, empty slots do nothing when clicked.
                if ((this.command == null)) {
                    return;
                }
                object sender = null;
                CommandsEventArgs args = null;
                if ((this.menuState.externalHandler == false)) {
                    args = new CommandsEventArgs(null, this.command.ID, this.id, -1, -1);
                    sender = null;
                }
                else {
                    int len;
                    // ProcessPush gives the pushed item number and a length. A leaf command
                    // reports both; a command with sub-commands reports its ID and the item
                    // number.
                    int nItem = this.menuState.commands.ProcessPush(this, nID, this.command, out len);
                    ISubCommandList list = this.command.SubCommands;
                    if (((list == null) 
                                || (list.Count == 0))) {
                        args = new CommandsEventArgs(nItem, len);
                    }
                    else {
                        args = new CommandsEventArgs(this.command.ID, nItem);
                    }
                    // Menu has to be set before a click in this branch, because its Parent becomes
                    // the sender.
                    sender = this.Menu.Parent;
                }
                args.context = this.menuState.context;
                this.menuState.handler(sender, args);
            }
            else {
                // Without a handler the click is pushed straight into the collection along with
                // the owning menu and context.
                this.menuState.commands.PushCommand(this.Menu, nID, this.command, true, this.menuState.context);
            }
        }

        internal void MeasureItem(Graphics graphics) {
            System.Windows.Forms.MeasureItemEventArgs mie = new System.Windows.Forms.MeasureItemEventArgs(graphics, this.Index);
            ICommand cmd;
            int nID;
            this.GetCommandAndID(out cmd, out nID);
            // The painter fills ItemWidth and ItemHeight, which become this item's Width and
            // Height.
            MeasureItemCmdEventArgs mice = ComboPainter.CreateMeasureItemArgs(mie, null, nID, this.Index);
            CommandPaintFlags flags = this.menuState.paintFlags;
            if (this.indent != 0) {
                flags = (flags | CommandPaintFlags.IndentText);
            }
            this.menuState.commands.Painter.OnMeasureItem(this.menuState.commands, mice, flags, cmd, nID);
            this.Width = mice.ItemWidth;
            this.Height = mice.ItemHeight;
        }

        public void OnPaint(PaintEventArgs e) {
            CommandPaintFlags flags = this.menuState.paintFlags;
            if ((this.indent != 0)) {
                flags = (flags | CommandPaintFlags.IndentText);
            }
            // The clip rectangle is used as the item bounds, and Selected is merged into the
            // stored draw state.
            DrawItemCmdEventArgs die = new DrawItemCmdEventArgs(e.Graphics, this.Font, e.ClipRectangle, this.Index, this.State, this.id, 0);
            die.State = ((DrawItemCmdState)((die.State | (this.Selected ? DrawItemCmdState.Selected : DrawItemCmdState.None))));
            this.menuState.commands.Painter.OnDrawItem(this.menuState.commands, die, flags, this.command, this.id);
        }
        
        /// <summary>
        /// The text and image properties return -1 or null for empty slots that have no command.
        /// </summary>
        public int ImageIndex {
            get {
                if ((this.command != null)) {
                    return this.command.ImageIndex;
                }
                return -1;
            }
        }
        
        public string Text {
            get {
                if ((this.command != null)) {
                    return this.command.Text;
                }
                return null;
            }
        }
        
        public string AlternateText {
            get {
                if ((this.command != null)) {
                    return this.command.AlternateText;
                }
                return null;
            }
        }
        
        public ContextMenu Menu {
            get {
                return this.menu;
            }
            set {
                this.menu = value;
            }
        }
        
        public MenuItemRightImageMode RightImageMode {
            get {
                return MenuItemRightImageMode.None;
            }
        }
        
        public System.Drawing.Image RightImageStrip {
            get {
                return null;
            }
        }
        
        public System.Drawing.Size RightImageSize {
            get {
                return System.Drawing.Size.Empty;
            }
        }
        
        public bool DrawSeparator {
            get {
                return this.drawSeparator;
            }
            set {
                this.drawSeparator = value;
            }
        }
        
        public bool Visible {
            get {
                return this.visible;
            }
            set {
                this.visible = value;
            }
        }
        
        public bool CloseOnClick {
            get {
                return this.closeOnClick;
            }
            set {
                this.closeOnClick = value;
            }
        }
        
        public bool AfterSeparator {
            get {
                return string.IsNullOrEmpty(this.ControlTypeName);
            }
        }
        
        public ICommand Command {
            get {
                return this.command;
            }
        }
        
        /// <summary>
        /// This is the command's own ID rather than the stored id, so a virtual-list item reports
        /// its parent's ID.
        /// </summary>
        public int ID {
            get {
                if ((this.command != null)) {
                    return this.command.ID;
                }
                return -1;
            }
        }
        
        public string ControlTypeName {
            get {
                if ((this.command != null)) {
                    return this.command.ControlTypeName;
                }
                return string.Empty;
            }
        }
        
        public bool Selected {
            get {
                return this.selected;
            }
            set {
                this.selected = value;
            }
        }
        
        public bool Checked {
            get {
                return ((this.command != null) 
                            && this.command.Checked);
            }
        }
        
        public bool ForceList {
            get {
                return this.forceList;
            }
            set {
                this.forceList = value;
            }
        }
    }
}
