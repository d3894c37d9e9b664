/*
 * Keeps an ordered list of command IDs belonging to the command whose ID it holds, persisted as
 * the "Items" array. Adding and inserting check each ID against the owning CommandCollection, and
 * edits through the list members mark that command dirty with DirtyList. After ResetPrefix the
 * indexer stops reading the list and answers each position below the prefix count with the
 * position itself.
 */
using System;
using System.Collections;
namespace SysaVo.WinForms {
using System.Collections.Generic;
using SysaVo.WinForms.Internal;
public sealed class SubCommandCollection: IList<int>, ICollection, ISubCommandList, IPersistable {
  private List<int> items=new List<int>();
  private int selectedIndex;
  private int prefixCount;
  private CommandCollection commands;
  private int commandId;
  public SubCommandCollection() {
    // -1 means no selection and no prefix mode.
    this.selectedIndex=-1;
    this.prefixCount=-1;
  }
  internal SubCommandCollection(int commandId, CommandCollection commands): this() {
    this.commands=commands;
    this.commandId=commandId;
  }
  void IPersistable.Save(IPersistWriter writer) {
    writer.WriteArray("Items", (int[])this.items.ToArray(), typeof (int[]), typeof (int));
  }
  void IPersistable.Load(IPersistReader reader) {
    bool hasValue;
    // When hasValue is false the list stays empty; loading marks nothing dirty.
    int[] items=(int[])reader.ReadArray("Items", null, typeof (int[]), typeof (int), out hasValue);
    this.items.Clear();
    if (hasValue)
      this.items.AddRange(items);
  }
  /// <summary>
  /// An n equal to Count appends; an n above Count makes List.Insert throw.
  /// </summary>
  internal void SetOrInsert(int n, int b) {
    if (n<this.items.Count)
      this.items[n]=b;
    else
      this.items.Insert(n, b);
  }
  /// <summary>
  /// Empties the stored IDs, so Count becomes 0, and puts the selection on the first position.
  /// </summary>
  internal void ResetPrefix(int n) {
    this.prefixCount=n;
    this.items.Clear();
    this.selectedIndex=0;
  }
  internal int CommandId {
    get{
      return this.commandId;
    }
    set{
      this.commandId=value;
    }
  }
  internal CommandCollection Commands {
    get{
      return this.commands;
    }
    set{
      this.commands=value;
    }
  }
  /// <summary>
  /// Without an owning collection the change goes unreported.
  /// </summary>
  private void NotifyChanged() {
    if (this.commands==null)
      return;
    Command command=this.commands[this.commandId];
    command.MarkDirty(CommandStates.DirtyList);
  }
  /// <summary>
  /// Once a collection is set, -1 passes without lookup; any other ID must already be in it.
  /// </summary>
  private void ValidateCommand(int commandId) {
    if (this.commands==null)
      throw new InvalidOperationException("The command must be added to the Commands collection");
    if (commandId==-1)
      return;
    if (this.commands[commandId]==null)
      throw new ArgumentOutOfRangeException("commandId");
  }
  public int this[int n] {
    get{
      // With prefixCount 3, positions 0 to 2 return themselves and position 5 returns -1.
      if (this.prefixCount != -1) {
        if (n < this.prefixCount){
          return n;
        }
      }
      else {
        if (n >= this.items.Count){
          return -1;
        }
        return this.items[n];
      }
      return -1;
    }
    set{
      // Marks dirty before writing and skips ValidateCommand.
      this.NotifyChanged();
      this.SetOrInsert(n, value);
    }
  }
  public int SelectedIndex {
    get{
      return this.selectedIndex;
    }
    set{
      // With Count 3, 7 becomes 2 and -5 becomes 0; an empty list gives 0.
      this.selectedIndex=Math.Max(Math.Min(value, this.Count - 1), 0);
    }
  }
  void ICollection.CopyTo(Array items, int index) {
    ((ICollection)this.items).CopyTo(items, index);
  }
  bool ICollection.IsSynchronized {
    get{
      return ((ICollection)this.items).IsSynchronized;
    }
  }
  object ICollection.SyncRoot {
    get{
      return ((ICollection)this.items).SyncRoot;
    }
  }
  System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
    return this.items.GetEnumerator();
  }
  public int Count {
    get{
      return this.items.Count;
    }
  }
  public void AddRange(int[] commands) {
    // These IDs are not validated.
    this.items.AddRange(commands);
    this.NotifyChanged();
  }
  public void Add(int commandId) {
    this.ValidateCommand(commandId);
    this.items.Add(commandId);
    this.NotifyChanged();
  }
  public void Insert(int index, int commandId) {
    this.ValidateCommand(commandId);
    this.items.Insert(index, commandId);
    this.NotifyChanged();
  }
  public void CopyTo(int[] items, int index) {
    this.items.CopyTo(items, index);
  }
  public void Clear() {
    // Clear and RemoveAt mark dirty before the change, Add and Insert after it.
    this.NotifyChanged();
    this.items.Clear();
  }
  public void RemoveAt(int index) {
    this.NotifyChanged();
    this.items.RemoveAt(index);
  }
  /// <summary>
  /// Returns the first match, so with duplicate IDs Remove drops only the earliest.
  /// </summary>
  public int IndexOf(int commandId) {
    int count=this.items.Count;
    for (int i=0; i < count; i++)
      if (commandId==this.items[i])
        return i;
    return -1;
  }
  public bool Contains(int commandId) {
    return this.IndexOf(commandId) >= 0;
  }
  bool System.Collections.Generic.ICollection<int>.IsReadOnly {
    get{
      return false;
    }
  }
  bool System.Collections.Generic.ICollection<int>.Remove(int item) {
    int index=this.IndexOf(item);
    if (index >= 0){
      this.RemoveAt(index);
      return true;
    }
    return false;
  }
  System.Collections.Generic.IEnumerator<int> System.Collections.Generic.IEnumerable<int>.GetEnumerator() {
    return this.items.GetEnumerator();
  }
}
}
