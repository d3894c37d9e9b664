/*
 * Extends the colorable base with a graphical tree: each element owns a root GraphicalNode created
 * in the constructor, exposed internally as RootNode and to ITreeElement as Root. The node's
 * Update event is routed to the virtual rootNode_Update, which does nothing here and can be
 * overridden by derived elements. The serialization and state hooks add this class's own
 * PropertyManager, which has no property names, as one level in the chain between derived classes
 * and BaseColorable.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Drawing.Design;
using System.IO;

using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Tree;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
  [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
  public abstract class BaseElement : BaseColorable, ITreeElement
  {
    #region Construction

    /// <summary>
    /// Empty name list, so this manager tracks no properties but still occupies its own level in
    /// the saved state.
    /// </summary>
    SysaVo.WinForms.Internal.PropertyManager Properties = new PropertyManager(PropertyNames);

    private static readonly string[] PropertyNames = 
    {
    };

    private readonly GraphicalNode m_rootNode;

    /// <summary>
    /// Constructs new instance of this object with the specified <see cref="System.Drawing.Color">Color</see>.
    /// </summary>
    /// <param name="color">Element color</param>
    internal BaseElement(Color color)
      : base(color)
    {
      // The node gets its update handler and a back-reference to this element before any derived
      // constructor body runs.
      m_rootNode = new GraphicalNode();
      m_rootNode.Update += rootNode_Update;
      m_rootNode.UnderlyingElement = this;
    }

    /// <summary>
    /// Constructs new instance of this object.
    /// </summary>
    internal BaseElement()
      : this(Color.Empty)
    {
    }

    internal GraphicalNode RootNode
    {
      get { return m_rootNode; }
    }

    object ITreeElement.Root
    {
      get { return m_rootNode; }
    }

    /// <summary>
    /// Called for each Update raised by the root node; overrides react to tree changes.
    /// </summary>
    internal virtual void rootNode_Update(object sender, UpdateEventArgs e)
    {
    }

    private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
    {
      return null;
    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
    protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
    {
      // Saves at the given level and passes level + 1 to BaseColorable, which uses the next level
      // for its own base; restoring must use the same numbering.
      Properties.SaveState(savedPropertyManagers, level, index);
      base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0 /*index*/, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
      isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
      isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
    protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
    {
      Properties.RestoreFromState(savedPropertyManagers, level, index);
      base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0 /*index*/, reverseOperations);
    }

    /// <summary>
    /// Base first, then the own manager, the same order BaseColorable uses.
    /// </summary>
    protected override void ResetDirty()
    {
      base.ResetDirty();
      Properties.ResetDirty();
    }

    protected override void MakeSetDirty()
    {
      base.MakeSetDirty();
      Properties.MakeSetDirty();
    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
    protected override void Save(SysaVo.WinForms.Internal.IPersistWriter writer)
    {
      base.Save(writer);
      bool skipOwnProperties = false;
      if (skipOwnProperties)
        return;

      // Only the manager state is written here, since this class has no named properties of its
      // own.
      this.Properties.Save(writer);

    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
    [SuppressMessage("Microsoft.Maintainability", "CA1500:VariableNamesShouldNotMatchFieldNames",
      MessageId = "b")]
    protected override void Load(SysaVo.WinForms.Internal.IPersistReader reader)
    
    {
      base.Load(reader);
      bool skipOwnProperties = false;
      if (skipOwnProperties)
        return;
      this.Properties.Load(reader);
    }
    #endregion //serialization

  }
}
