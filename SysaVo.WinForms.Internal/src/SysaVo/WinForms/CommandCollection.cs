using System;
using System.Drawing;
namespace SysaVo.WinForms {
using System.Collections.Generic;
using SysaVo.WinForms.Internal;
/// <summary>
/// The commands of a program, in the order they were added. Commands are found by index
/// (position) or by ID; sub-command lists hold IDs.
/// </summary>
public sealed class CommandCollection: ICommandCollection, IEnumerable<Command> {
  private List<Command> items=new List<Command>();
  private CommandPainter painter=new CommandPainter();
  private ICommandUI ui=new CommandUI();
  public int Count {
    get{
      return this.items.Count;
    }
  }
  /// <summary>
  /// The command with an ID, or null when there is none.
  /// </summary>
  public Command this[int id] {
    get{
      return this.GetCommandFromIndex(this.GetCommandIndexFromID(id));
    }
  }
  public CommandPainter Painter {
    get{
      return this.painter;
    }
  }
  /// <summary>
  /// Adds a command and returns its index. IDs must be unique.
  /// </summary>
  public int Add(Command command) {
    if (command==null)
      throw new ArgumentNullException("command");
    if (this.GetCommandIndexFromID(command.ID) >= 0)
      throw new ArgumentException("A command with this ID is already in the collection", "command");
    command.Attach(this);
    this.items.Add(command);
    return this.items.Count - 1;
  }
  /// <summary>
  /// The command at an index, or null when the index is out of range.
  /// </summary>
  public Command GetCommandFromIndex(int index) {
    if (index < 0 || index >= this.items.Count)
      return null;
    return this.items[index];
  }
  ICommand ICommandCollection.GetCommandFromIndex(int index) {
    return this.GetCommandFromIndex(index);
  }
  public int GetCommandIndexFromID(int id) {
    int count=this.items.Count;
    for (int i=0; i < count; i++)
      if (this.items[i].ID==id)
        return i;
    return -1;
  }
  /// <summary>
  /// A virtual-list entry comes with its position negated (CommandMenuItem.OnClick) and gives the
  /// position; any other entry gives the command index it was built with. len is the length of the
  /// entry's text.
  /// </summary>
  int ICommandCollection.ProcessPush(CommandMenuItem item, int nID, ICommand cmd, out int len) {
    string text=item.Text;
    len=text==null ? 0 : text.Length;
    return nID < 0 ? -nID : nID;
  }
  /// <summary>
  /// A command with sub-commands or an option panel opens its menu at pt, in the source's client
  /// coordinates; the menu's choice goes to handler, or to the context when handler is null. Any
  /// other command is raised at once. rcSource, the pushed area of the source, is not needed to
  /// place the menu.
  /// </summary>
  void ICommandCollection.PushCommand(object source, int nCmd, ICommand cmd, Point pt, Rectangle rcSource, CommandEventHandler handler, CommandMenuFlags flags, CommandEventHandler handlerSetup, ICommandContext context) {
    if (cmd.HasMenuSubItems || !string.IsNullOrEmpty(cmd.ControlTypeName)) {
      this.ui.ShowMenu(source, pt, this, cmd, handler, flags, handlerSetup, context, null, null, null);
      return;
    }
    if (handler==null) {
      ((ICommandCollection)this).PushCommand(source, nCmd, cmd, false, context);
      return;
    }
    CommandsEventArgs args=new CommandsEventArgs(source, cmd.ID, nCmd, pt.X, pt.Y);
    args.context=context;
    handler(source, args);
  }
  /// <summary>
  /// Passes the command to the context's OnCommandEvent; without a context nobody is told. From a
  /// menu, a negative nID is a virtual-list position and is passed as a positive index.
  /// </summary>
  void ICommandCollection.PushCommand(object source, int nID, ICommand cmd, bool bFromMenu, ICommandContext context) {
    if (context==null)
      return;
    if (bFromMenu && nID < 0)
      nID=-nID;
    CommandsEventArgs args=new CommandsEventArgs(source, cmd.ID, nID, -1, -1);
    args.context=context;
    bool handled=false;
    context.OnCommandEvent(source, args, ref handled);
  }
  public IEnumerator<Command> GetEnumerator() {
    return new CommandEnumerator(this);
  }
  System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
    return this.GetEnumerator();
  }
}
}
