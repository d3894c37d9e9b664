using System;
namespace SysaVo.WinForms {
using System.Collections.Generic;
using SysaVo.WinForms.Internal;
/// <summary>
/// A command of a CommandCollection: an ID with its text, image and state, and the IDs of its
/// sub-commands, which make up its menu.
/// </summary>
public class Command: ICommand {
  private int id;
  private string text;
  private string alternateText;
  private int imageIndex;
  private CommandStyles style;
  private bool isChecked;
  private bool enabled;
  private bool visible;
  private string controlTypeName;
  private int fixedMenuSize;
  private int selectedItemIndex;
  private CommandStates state;
  private SubCommandCollection subCommands;
  public Command(int id): this(id, null) {
  }
  public Command(int id, string text) {
    this.id=id;
    this.text=text;
    this.imageIndex=-1;
    this.enabled=true;
    this.visible=true;
    // -1: no row limit in the menu, and no entry with a shown option panel.
    this.fixedMenuSize=-1;
    this.selectedItemIndex=-1;
    this.subCommands=new SubCommandCollection(id, null);
  }
  /// <summary>
  /// Called when the command is added to a collection, so its sub-commands can be checked against
  /// that collection.
  /// </summary>
  internal void Attach(CommandCollection commands) {
    this.subCommands.Commands=commands;
    this.subCommands.CommandId=this.id;
  }
  /// <summary>
  /// Adds state flags, such as DirtyList after the sub-commands changed.
  /// </summary>
  internal void MarkDirty(CommandStates flags) {
    this.state|=flags;
  }
  public CommandStates State {
    get{
      return this.state;
    }
  }
  public int ID {
    get{
      return this.id;
    }
  }
  public string Text {
    get{
      return this.text;
    }
    set{
      this.text=value;
    }
  }
  /// <summary>
  /// Drawn when Text is empty.
  /// </summary>
  public string AlternateText {
    get{
      return this.alternateText;
    }
    set{
      this.alternateText=value;
    }
  }
  /// <summary>
  /// Index in the painter's Images, -1 for none.
  /// </summary>
  public int ImageIndex {
    get{
      return this.imageIndex;
    }
    set{
      this.imageIndex=value;
    }
  }
  public CommandStyles Style {
    get{
      return this.style;
    }
    set{
      this.style=value;
    }
  }
  public bool Checked {
    get{
      return this.isChecked;
    }
    set{
      this.isChecked=value;
    }
  }
  /// <summary>
  /// Disabled sub-commands are left out of menus.
  /// </summary>
  public bool Enabled {
    get{
      return this.enabled;
    }
    set{
      this.enabled=value;
    }
  }
  /// <summary>
  /// Hidden sub-commands are left out of menus.
  /// </summary>
  public bool Visible {
    get{
      return this.visible;
    }
    set{
      this.visible=value;
    }
  }
  /// <summary>
  /// "type, assembly" of the IMenuControl shown beside the menu for this command; null or empty
  /// for none.
  /// </summary>
  public string ControlTypeName {
    get{
      return this.controlTypeName;
    }
    set{
      this.controlTypeName=value;
    }
  }
  public int FixedMenuSize {
    get{
      return this.fixedMenuSize;
    }
    set{
      this.fixedMenuSize=value;
    }
  }
  public int SelectedItemIndex {
    get{
      return this.selectedItemIndex;
    }
    set{
      this.selectedItemIndex=value;
    }
  }
  public bool HasMenuSubItems {
    get{
      return this.subCommands.Count > 0;
    }
  }
  public SubCommandCollection SubCommands {
    get{
      return this.subCommands;
    }
  }
  ISubCommandList ICommand.SubCommands {
    get{
      return this.subCommands;
    }
  }
  void ICommand.FillMenuSubItems(ICommandCollection cmds, IList<IContextMenuItem> items, CommandEventHandler handler, bool bExternalHandler, CommandEventHandler handlerSetup, ICommandContext context) {
    CommandMenuItem.GetItems(cmds, this, items, handler, bExternalHandler, handlerSetup, context);
  }
}
}
