/*
 * Holds the per-menu settings that every CommandMenuItem from one GetItems call shares. The
 * constructor copies the parent command's style and ID and the handlers and context, and derives
 * paint flags and owner drawing from the style and from whether a handler exists. cmdParent is
 * dereferenced, so it must not be null.
 */
namespace SysaVo.WinForms.Internal {
    using System.Collections.Generic;
    
    
    internal sealed class CommandMenuState {
        
        internal CommandStyles styles;
        
        internal ICommandCollection commands;
        
        /// <summary>
        /// These are the default flags; the constructor adds and removes flags on top of them.
        /// </summary>
        internal CommandPaintFlags paintFlags = (CommandPaintFlags.List | (CommandPaintFlags.NoSelector | (CommandPaintFlags.MenuBar | CommandPaintFlags.Text)));
        
        internal ICommand parentCommand;
        
        internal CommandEventHandler handler;
        
        internal CommandEventHandler handlerSetup;
        
        internal int commandId;
        
        internal bool ownerDraw = false;
        
        internal bool externalHandler;
        
        internal ICommandContext context;
        
        public CommandMenuState(ICommandCollection cmds, ICommand cmdParent, CommandEventHandler handler, bool bExternalHandler, CommandEventHandler handlerSetup, ICommandContext context) {
            this.commands = cmds;
            this.parentCommand = cmdParent;
            this.styles = cmdParent.Style;
            this.handler = handler;
            this.handlerSetup = handlerSetup;
            commandId = cmdParent.ID;
            this.ownerDraw = (this.styles & CommandStyles.OwnerDraw) 
                        != 0;
            externalHandler = bExternalHandler;
            this.context = context;
            // Virtual lists are drawn without images and always owner-drawn, whatever OwnerDraw
            // says.
            if ((this.styles & CommandStyles.VirtualList) != 0) {
                this.paintFlags = (this.paintFlags | CommandPaintFlags.NoImage);
                this.ownerDraw = true;
            }
            // The presence of a handler chooses between NoListSel and ComboEdit.
            if ((handler != null)) {
                this.paintFlags = (this.paintFlags | CommandPaintFlags.NoListSel);
            }
            else {
                this.paintFlags = (this.paintFlags | CommandPaintFlags.ComboEdit);
            }
            // This runs last so it can undo earlier choices: with PreferImage and a handler, the
            // flags end as List, MenuBar, Text and MenuFixes.
            if ((this.styles & CommandStyles.PreferImage) != 0) {
                this.paintFlags = (this.paintFlags | CommandPaintFlags.MenuFixes);
                this.paintFlags = (this.paintFlags & ~(CommandPaintFlags.NoSelector | (CommandPaintFlags.NoCheck | (CommandPaintFlags.NoListSel | CommandPaintFlags.ComboEdit))));
            }
        }
    }
}
