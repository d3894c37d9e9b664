namespace SysaVo.WinForms {
using System.Collections.Generic;
/// <summary>
/// Walks the collection by position; Current before MoveNext or after the end passes an
/// out-of-range position to GetCommandFromIndex, which gives null.
/// </summary>
internal sealed class CommandEnumerator: IEnumerator<Command> {
  private int position;
  private CommandCollection commands;
  public CommandEnumerator(CommandCollection commands) {
    this.commands=commands;
    this.position=-1;
  }
  Command IEnumerator<Command>.Current {
    get{
      return this.commands.GetCommandFromIndex(this.position);
    }
  }
  object System.Collections.IEnumerator.Current {
    get{
      return ((IEnumerator<Command>)this).Current;
    }
  }
  void System.IDisposable.Dispose() {
  }
  public bool MoveNext() {
    this.position++;
    // Count is read on every step, so additions during a walk are reached.
    return this.position < this.commands.Count;
  }
  public void Reset() {
    this.position=-1;
  }
}
}
