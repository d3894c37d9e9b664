using System.Collections;

using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Tree
{
  #region GraphicalNode

  /// <summary>
  /// Provides an internal representation of a node within the tree of items to be drawn.
  /// </summary>
  internal class GraphicalNode : GraphicalTreeItem, ILayerableGraphicalNode
  {
    #region Constructor

    /// <summary>
    /// Initializes a new instance of the <see cref="GraphicalNode"/> class.
    /// </summary>
    public GraphicalNode()
    {
    } // GraphicalNode()

    #endregion

    #region Public

    /// <summary>
    /// Retrieves the collection of children items which belong to this node.
    /// </summary>
    public GraphicalTreeItemCollection Items
    {
      get
      {
        // The child collection is created on first access; even Dispose or HasTreeItem will create
        // an empty one.
        if (m_childs == null)
          m_childs = new GraphicalTreeItemCollection( this );

        return m_childs;
      } // get
    } // Items

    /// <summary>
    /// Releases all resources used by this graphical node.
    /// </summary>
    public override void Dispose ()
    {
      // Children are disposed before the base releases this node's clipping. They are not removed
      // from Items.
      foreach (GraphicalTreeItem item in Items)
        item.Dispose();

      base.Dispose();
    } // Dispose

    /// <summary>
    /// Called back when the node has been updated.
    /// </summary>
    public void OnPostUpdate( PostUpdateEventArgs e )
    {
      if ( PostUpdate != null )
        PostUpdate ( this, e );
    } // OnPostUpdate

    /// <summary>
    /// Returns or sets whether the node is at the root of the tree.
    /// </summary>
    public bool StartNewTree
    {
      get
      {
        return m_startNewTree;
      } // get

      set
      {
        m_startNewTree = value;
      } // set
    } // StartNewTree

    /// <summary>
    /// Returns or sets whether the node caches its image in order to be re-used without 
    /// having to re-update it fully.
    /// </summary>
    public bool RegisterForOptimizedInvalidation
    {
      get
      {
        return m_registerForOptimizedInvalidation;
      } // get

      set
      {
        m_registerForOptimizedInvalidation = value;
      } // set
    } // RegisterForOptimizedInvalidation

    /// <summary>
    /// Retrieves whether the give item (may be a node) is a child of this node.
    /// </summary>
    /// <param name="searchedItem">The graphical tree item to check</param>
    /// <returns>
    /// Returns true if <paramref name="searchedItem" />is a child of this node; otherwise, false.
    /// </returns>
    public bool HasTreeItem ( GraphicalTreeItem searchedItem )
    {
      // Depth-first search over all descendants by reference, not just direct children.
      foreach (GraphicalTreeItem item in Items)
      {
        // Is it equal to the searched item? 
        if (item == searchedItem)
          return true;

        // If not, checks recursively the sub-nodes.
        if (item is GraphicalNode)
        {
          GraphicalNode node = (GraphicalNode) item;
          if (node.HasTreeItem( searchedItem ))
            return true;
        }
      }

      return false;
    } // HasTreeItem

    public void BuildPath( GraphicalNode node, Queue queue )
    {
      // Queues the given node first, then each ancestor up to the root, giving a leaf-to-root
      // order. This instance itself isn't used.
      queue.Enqueue( node );

      if (node.Parent != null)
        BuildPath( node.Parent, queue );        
    } // BuildPath

    /// <summary>
    /// Retrieves whether the node must be updated only once during all regeneration processes. 
    /// </summary>
    public bool UpdateOnlyOnce
    {
      get
      {
        return m_updateOnlyOnce;
      } // get
    } // UpdateOnlyOnce

    /// <summary>
    /// Mark the node for being updated only once during all regeneration processes. 
    /// </summary>
    public void MarkForBeingUpdatedOnlyOnce()
    {
      m_updateOnlyOnce = true;
    } // MarkForBeingUpdatedOnlyOnce

    #endregion

    #region Fields

    private GraphicalTreeItemCollection m_childs;
    private bool m_startNewTree;
    private bool m_registerForOptimizedInvalidation;
    private bool m_updateOnlyOnce;

    #endregion

    #region Implementation (Events)

    /// <summary>
    /// Raised when after the node was update.
    /// </summary>
    public event PostUpdateEventHandler PostUpdate;

    GraphicalLayerNode ILayerableGraphicalNode.ParentLayer { get; set; }
    #endregion
  } // Class GraphicalNode
  #endregion
} // Namespace DravoTec.WinForms.Gauge.Tree
