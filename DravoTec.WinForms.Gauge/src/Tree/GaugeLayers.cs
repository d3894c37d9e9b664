/*
 * Keeps the paint order of a gauge's graphical layers. Each layer is a GraphicalLayerRootNode
 * stored in m_layerNodes under the element that owns it, while m_layerElements (a LayerCollection)
 * holds those keys in paint order, sorted by layer type unless an element carries its own layer
 * index. Gauge collections report added and removed items through AddCollectionItem and
 * RemoveCollectionItem, which wrap each item's tree root in a layer node; a scale expands into
 * several layers (scale, tickmarks, indicators and, for radial scales, a cap). Enumeration yields
 * the layer nodes in m_layerElements order, and the InvalidateContents methods walk that tree,
 * recursing into nested child layers and inner gauges, to mark layers for redraw.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Collections.Generic;
using DravoTec.WinForms.Gauge.Primitives;
using System.Collections.ObjectModel;
using System.IO;

namespace DravoTec.WinForms.Gauge.Tree {
    internal class GaugeLayers : IEnumerable<GraphicalLayerRootNode>, IEnumerable {
		MemoryStream m_cachedGauge;
		internal MemoryStream CachedGaugeImage {
			get { return m_cachedGauge; }
			set { m_cachedGauge = value; }
		}

        /// <summary>
        /// Maps each owner element to its layer node. Add uses Dictionary.Add, so registering the
        /// same key twice throws. Glare instances all compare equal, so at most one Glare key can
        /// exist here.
        /// </summary>
        private Dictionary<ILayerableElement, GraphicalLayerRootNode> m_layerNodes = new Dictionary<ILayerableElement, GraphicalLayerRootNode>();

        /// <summary>
        /// Layer keys in paint order. ClearLayerElements removes keys here without touching
        /// m_layerNodes, so the two can differ, and Count reports m_layerNodes.
        /// </summary>
        private LayerCollection m_layerElements = new LayerCollection();

        /// <summary>
        /// Shared by all instances: maps a gauge collection type to the layer type its items go
        /// into. The static constructor fills it once.
        /// </summary>
        private static Dictionary<Type, GaugeLayerType> m_collectionsAsLayers;

        static GaugeLayers() {
			m_collectionsAsLayers = new Dictionary<Type, GaugeLayerType>();
            InitializeCollectionsAsLayers();
        }

		/// <summary>
		/// Removes every key except InvisibleLayerKey entries from the paint order. Matches are
		/// gathered first and removed in a second loop, because removing inside the foreach would
		/// invalidate the enumerator. m_layerNodes is left unchanged.
		/// </summary>
		internal void ClearLayerElements() {
			Collection<ILayerableElement> elemsToClear = new Collection<ILayerableElement>();
			foreach (ILayerableElement element in m_layerElements) {
				if (!(element is InvisibleLayerKey)) {
					elemsToClear.Add(element);
				}
			}
			foreach (ILayerableElement elemToClear in elemsToClear) {
				m_layerElements.Remove(elemToClear);
			}
		}

		internal void Add(GraphicalLayerRootNode node) {
            Add(node, null);
        }

        /// <summary>
        /// Registers node under element and inserts the key into the paint order. When element is
        /// null, a new InvisibleLayerKey is created on each call; that class does not override
        /// Equals, so these keys never collide.
        /// </summary>
        internal void Add(GraphicalLayerRootNode node, ILayerableElement element) {

            if (element == null) {
                element = new InvisibleLayerKey();
            }

            int index = 0;

            GaugeLayerType layerType = node.LayerType;
            // Adding .5 puts the identifier strictly between two integer layer types. The scan
            // below therefore never finds an equal value, and the node lands after every existing
            // layer of the same type.
            float layerIdentifier = (int)layerType + .5f;

			ILayerableIndexedElement indexedElement = element as ILayerableIndexedElement;

            m_layerNodes.Add(element, node);
            

            // An element that already carries a layer index keeps that position, or is appended
            // when the index is past the end. The LayerCollection then renumbers the elements that
            // follow.
            if (indexedElement != null && indexedElement.LayerIndex != -1) {
                index = indexedElement.LayerIndex;

                if (m_layerElements.Count <= index) {
                    m_layerElements.Add(element);
                } else {
                    m_layerElements.Insert(index, element);
                }

                return;
            }

            // After the scan, index points just before the first element whose layer type is
            // greater. Example: with existing types 1, 2, 2, 3 and a new type 2 (identifier 2.5),
            // the loop passes the first three, sets index 3 and breaks at the 3, so the node goes
            // to index 3. An empty list leaves index 0; if no greater type exists, index ends at
            // Count.
            for (int i = 0; i < m_layerElements.Count; i++) {
                ILayerableElement currentElement = m_layerElements[i];

                float currentIdentifier = -1;

                // A null entry gets identifier -1 and is always passed over.
                if (currentElement != null) {
                    currentIdentifier = (int)m_layerNodes[currentElement].LayerType;
                }

                if (layerIdentifier < currentIdentifier) {
                    index = i;
                    break;
                } else {
                    index = i + 1;
                }
            }

            m_layerElements.Insert(index, element);
        }

        /// <summary>
        /// Removes the specified node.
        /// </summary>
        /// <param name="node">The node.</param>
        internal void Remove(GraphicalLayerRootNode node) {
            // The dictionary is keyed by element, not by node, so the key is found by scanning for
            // this exact node. The node is removed from both collections and disposed, so callers
            // must not reuse it.
            ILayerableElement keyToRemove = null;
			Dictionary<ILayerableElement, GraphicalLayerRootNode>.KeyCollection keys = m_layerNodes.Keys;
            foreach (ILayerableElement element in keys) {
                if (m_layerNodes[element] == node) {
                    keyToRemove = element;
                    break;
                }
            }

            m_layerNodes.Remove(keyToRemove);
            m_layerElements.Remove(keyToRemove);
			node.Dispose();
        }

        /// <summary>
        /// Gets the number of layers.
        /// </summary>
        /// <value>The count.</value>
        public int Count {
            get {
                return m_layerNodes.Count;
            }
        }

        /// <summary>
        /// Gets the enumerator.
        /// </summary>
        /// <returns>The enumerator.</returns>
        public IEnumerator<GraphicalLayerRootNode> GetEnumerator() {
            // Yields layer nodes in paint order and skips null entries.
            foreach (ILayerableElement element in m_layerElements) {
				// For a Glare entry, the node is fetched through the first Glare key found in
				// m_layerNodes, not through the entry itself.
				if (element is Glare) {
					ILayerableElement innerKey = null;
					foreach (ILayerableElement layerKey in m_layerNodes.Keys) {
						if (layerKey is Glare) {
							innerKey = layerKey;
							break;
						}
					}
					yield return m_layerNodes[innerKey];
				} else if (element != null) {
					yield return m_layerNodes[element];
				}
            }
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return GetEnumerator();
        }

        /// <summary>
        /// Gets the type of the layer from collection type.
        /// </summary>
        /// <param name="baseGaugeElementCollectionType">Type of the base gauge element collection.</param>
        /// <returns>The corresponding layer type</returns>
        private GaugeLayerType GetLayerTypeFromCollectionType(Type baseGaugeElementCollectionType) {
            GaugeLayerType layerType;
            // Collection types missing from the map yield GaugeLayerType.None.
            if (m_collectionsAsLayers.TryGetValue(baseGaugeElementCollectionType, out layerType)) {
                return layerType;
            }

            return GaugeLayerType.None;
        }

        /// <summary>
        /// Determines whether [is collection A layer] [the specified collection type].
        /// </summary>
        /// <param name="baseGaugeElementCollectionType">Type of the base gauge element collection.</param>
        /// <returns>
        /// 	<c>true</c> if [is collection A layer] [the specified collection type]; otherwise, <c>false</c>.
        /// </returns>
        private bool IsCollectionALayer(Type baseGaugeElementCollectionType) {
            return m_collectionsAsLayers.ContainsKey(baseGaugeElementCollectionType);
        }

        /// <summary>
        /// Adds the collection item to the layers.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <param name="sender">The sender.</param>
        internal void AddCollectionItem(object value, Type sender) {
            // Only collection types listed in m_collectionsAsLayers produce layers; items from any
            // other sender are ignored.
            if (IsCollectionALayer(sender)) {
                GaugeLayerType type = GetLayerTypeFromCollectionType(sender);
                GraphicalLayerRootNode newNode = new GraphicalLayerRootNode(type);

                // Scale collections are routed to AddScaleItem, which builds several layers for
                // each scale.
                if (sender == typeof(LinearScaleCollection) || sender == typeof(RadialScaleCollection)) {
                    AddScaleItem(value, sender);
                    return;
                }

                // Any other item becomes one root layer holding the item's tree root. The item is
                // recorded as the layer's underlying element and also serves as its key.
                newNode.Add((ILayerableGraphicalNode)(((ITreeElement)value).Root), value);
                Add(newNode, (ILayerableElement) value);
            }
        }

        /// <summary>
        /// Adds the scale item.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <param name="sender">The sender.</param>
        private void AddScaleItem(object value, Type sender) {
            // Adds the scale's own layer, then a Tickmarks layer keyed by its tickmarks, then one
            // layer per indicator, then a Cap layer for radial scales. Add sorts by layer type, so
            // this order only decides placement among layers of equal type.
            Scale scale = (Scale)value;
            Add(scale.GraphicalScaleLayer, scale);
            GraphicalLayerRootNode tickmarkTitleNode = new GraphicalLayerRootNode(GaugeLayerType.Tickmarks);
            tickmarkTitleNode.Add((ILayerableGraphicalNode)(((ITreeElement)scale.Tickmarks).Root), scale.Tickmarks);
            Add(tickmarkTitleNode, scale.Tickmarks);

            foreach (Indicator indicator in scale.Indicators) {
                AddCollectionItem(indicator, typeof(IndicatorCollection));
            }         

            if (value is RadialScale) {
                RadialScale radialScale = (RadialScale)value;
                GraphicalLayerRootNode capNode = new GraphicalLayerRootNode(GaugeLayerType.Cap);
                capNode.Add(radialScale.Cap.RootNode);
                Add(capNode, radialScale.Cap);
            }
        }

        /// <summary>
        /// Removes the collection item from the layers.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <param name="sender">The sender.</param>
        internal void RemoveCollectionItem(object value, Type sender) {
            // Mirrors AddCollectionItem: the item's root node is taken out of the layer that holds
            // it, and that layer is removed and disposed once it has no items left. A node found
            // in no layer is ignored.
            if (IsCollectionALayer(sender)) {
                if (sender == typeof(LinearScaleCollection) || sender == typeof(RadialScaleCollection)) {
                    RemoveScaleItem(value, sender);
                    return;
                }
                ILayerableGraphicalNode node = (ILayerableGraphicalNode)(((ITreeElement)value).Root);
                GraphicalLayerRootNode parentLayer = FindParentLayer(node);
                if (parentLayer != null) {
                    parentLayer.Remove(node);
                    if (parentLayer.Count == 0) {
                        Remove(parentLayer);
                    }
                }
            }
        }

        /// <summary>
        /// Tears down what AddScaleItem built: the tickmarks layer, each indicator, the radial cap,
        /// and finally the scale layer.
        /// </summary>
        private void RemoveScaleItem(object value, Type sender) {
            Scale scale = (Scale)value;

            Remove(FindParentLayer((ILayerableGraphicalNode)(((ITreeElement)scale.Tickmarks).Root)));

            foreach (Indicator indicator in scale.Indicators) {
                RemoveCollectionItem(indicator, typeof(IndicatorCollection));
            }   

            if (value is RadialScale) {
                RadialScale radialScale = (RadialScale)value;
                // The cap's layer is reached through the ParentLayer link that
                // GraphicalLayerNode.Add set, and it is cast to a root node for Remove.
                GraphicalLayerNode capLayer = ((ILayerableGraphicalNode)radialScale.Cap.RootNode).ParentLayer;
                capLayer.Remove(radialScale.Cap.RootNode);
                Remove((GraphicalLayerRootNode)capLayer);          

            }
            Remove(scale.GraphicalScaleLayer);
        }

        /// <summary>
        /// Scans every layer and returns the first one that holds node by reference, or null.
        /// </summary>
        internal GraphicalLayerRootNode FindParentLayer(ILayerableGraphicalNode node) {
            foreach (GraphicalLayerRootNode rootNode in m_layerNodes.Values) {
                if (rootNode.ContainsItem(node)) {
                    return rootNode;
                }
            }

            return null;
        }

        /// <summary>
        /// Initializes the collection as layers - each collection is corresponding to one corresponding to one layer.
        /// </summary>
        private static void InitializeCollectionsAsLayers() {
            // Titles and both scale collections share ScaleTickmarkTitle, so their layers are
            // ordered among themselves by index or insertion, not by type.
            m_collectionsAsLayers.Add(typeof(ImageCollection), GaugeLayerType.Image);
            m_collectionsAsLayers.Add(typeof(InnerGaugeCollection), GaugeLayerType.InnerGauge);
            m_collectionsAsLayers.Add(typeof(TitleCollection), GaugeLayerType.ScaleTickmarkTitle); 
            m_collectionsAsLayers.Add(typeof(LinearScaleCollection), GaugeLayerType.ScaleTickmarkTitle);
            m_collectionsAsLayers.Add(typeof(RadialScaleCollection), GaugeLayerType.ScaleTickmarkTitle);
            m_collectionsAsLayers.Add(typeof(IndicatorCollection), GaugeLayerType.Indicator);
        }

        /// <summary>
        /// Returns the layer registered for element, or null when it has none.
        /// </summary>
        internal GraphicalLayerRootNode FindLayer(ILayerableElement element) {
            if (m_layerNodes.ContainsKey(element)) {
                return m_layerNodes[element];
            }

            return null;
        }

        /// <summary>
        /// Walks up the Parent links until it reaches a node that sits directly in a layer, then
        /// raises that layer's ContentsInvalidated event and marks it invalid. If no node in the
        /// chain is layerable, nothing happens.
        /// </summary>
        internal static void InvalidateLayerContainer(GraphicalTreeItem invalidatedNode) {
			if (invalidatedNode is ILayerableGraphicalNode) {
				if (((ILayerableGraphicalNode)invalidatedNode).ParentLayer != null) {
                    ((ILayerableGraphicalNode)invalidatedNode).ParentLayer.InvalidateAll();
                }
            } else {
                if (invalidatedNode.Parent != null) {
                    InvalidateLayerContainer(invalidatedNode.Parent);
                }
            }
        }

        /// <summary>
        /// Marks every layer of this gauge for redraw, in paint order.
        /// </summary>
        public void InvalidateContents() {
            InvalidateContents(this);
        }

        public void InvalidateContents(GaugeLayers layers) {
            foreach (GraphicalLayerRootNode rootNode in layers) {
                InvalidateContents(rootNode);
            }
        }

        /// <summary>
        /// Depth first: nested child layers and, for an InnerGauge layer, all layers of the inner
        /// gauge are invalidated before this one. A layer already marked invalid is skipped
        /// together with everything below it.
        /// </summary>
        internal void InvalidateContents(GraphicalLayerNode invalidate) {
            if (!invalidate.Invalidated) {
                foreach (GraphicalTreeItem node in invalidate.Items) {
                    if (node is GraphicalLayerChildNode) {
                        InvalidateContents((GraphicalLayerNode)node);
                    }
                }

                if (invalidate is GraphicalLayerRootNode && ((GraphicalLayerRootNode)invalidate).LayerType == GaugeLayerType.InnerGauge) {
                    // The underlying element of an InnerGauge layer is cast to InnerBaseGauge, and
                    // the cast throws for any other type.
                    InvalidateContents(((InnerBaseGauge)invalidate.UnderlyingElement).GetInnerGauge().Layers);
                }

                invalidate.Invalidate();
            }
        }

        internal DravoTec.WinForms.Gauge.Primitives.ITreeElement RelatedGuage { get; set; }

        internal LayerCollection LayerElements { get { return m_layerElements; } }
    }

    internal abstract class GraphicalLayerNode : GraphicalTreeItem {
        /// <summary>
        /// Only the keys are used in this code, so the dictionary acts as a set of nodes compared
        /// by reference through LayerItemsComparer.
        /// </summary>
        private Dictionary<ILayerableGraphicalNode, bool> m_itemsCollection;

        internal event EventHandler ContentsInvalidated;

        /// <summary>
        /// New layers start out invalidated; Validate clears the flag.
        /// </summary>
        internal GraphicalLayerNode() {
            Invalidated = true;
        }

        /// <summary>
        /// Also records underlyingElement, which InvalidateContents reads for InnerGauge layers.
        /// </summary>
        internal void Add(ILayerableGraphicalNode node, object underlyingElement) {
            Add(node);
            UnderlyingElement = underlyingElement;
        }

        /// <summary>
        /// Adds the specified node.
        /// </summary>
        /// <param name="node">The node.</param>
        internal void Add(ILayerableGraphicalNode node) {
			// RemoveScaleItem and InvalidateLayerContainer follow the back-link set here. Adding a
			// node that is already in this layer throws from Dictionary.Add, after the link has
			// been set.
			node.ParentLayer = this;
            ItemsCollection.Add(node, false);
        }

        internal void Remove(ILayerableGraphicalNode node) {
			// Clears the back-link even when node was not in this layer.
			node.ParentLayer = null;
            ItemsCollection.Remove(node);
        }

        internal int Count {
            get {
                return ItemsCollection.Count;
            }
        }

        internal bool ContainsItem(ILayerableGraphicalNode node) {
            return ItemsCollection.ContainsKey(node);
        }

        /// <summary>
        /// Created on first access.
        /// </summary>
        private Dictionary<ILayerableGraphicalNode, bool> ItemsCollection {
            get {
                if (m_itemsCollection == null) {
                    m_itemsCollection = new Dictionary<ILayerableGraphicalNode, bool>(new LayerItemsComparer());
                }

                return m_itemsCollection;
            }
        }

        /// <summary>
        /// Builds a new list on each call, so callers can change the layer while iterating the
        /// result.
        /// </summary>
        internal List<ILayerableGraphicalNode> Items {
            get {
                List<ILayerableGraphicalNode> collection = new List<ILayerableGraphicalNode>(ItemsCollection.Count);

                foreach (KeyValuePair<ILayerableGraphicalNode, bool> pair in ItemsCollection) {
                    collection.Add(pair.Key);
                }

                return collection;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="GraphicalLayerNode"/> is invalidated.
        /// </summary>
        /// <value><c>True</c> if invalidated; otherwise, <c>false</c>.</value>
        internal bool Invalidated { get; private set; }

        internal void Invalidate() {
            Invalidated = true;
        }

        internal void Validate() {
            Invalidated = false;
        }

        /// <summary>
        /// Invalidates this parent layer and subsequent layers.
        /// </summary>
        internal void InvalidateAll() {
            // Subscribers are notified before the flag is set.
            if (ContentsInvalidated != null) {
                ContentsInvalidated(this, null);
            }
            Invalidate();
        }

		public override void Dispose() {
			base.Dispose();
		}
	}

    /// <summary>
    /// Compares nodes by reference only. Every node hashes to 0, so each lookup compares against
    /// the stored nodes one by one.
    /// </summary>
    internal class LayerItemsComparer : IEqualityComparer<ILayerableGraphicalNode> {
        #region IEqualityComparer<ILayerableGraphicalNode> Members

        public bool Equals(ILayerableGraphicalNode x, ILayerableGraphicalNode y) {
            return x == y;
        }

        public int GetHashCode(ILayerableGraphicalNode obj) {
            return 0;
        }

        #endregion

    }

    /// <summary>
    /// A top-level layer; its LayerType decides where GaugeLayers.Add places it.
    /// </summary>
    internal class GraphicalLayerRootNode : GraphicalLayerNode {
        public GraphicalLayerRootNode(GaugeLayerType layerType) {
            LayerType = layerType;
        }
        public GaugeLayerType LayerType { get; set; }

        public object CachedImage { get; set; }
    }

    /// <summary>
    /// A nested layer that can sit inside another layer; InvalidateContents recurses into these.
    /// </summary>
    internal class GraphicalLayerChildNode : GraphicalLayerNode, ILayerableGraphicalNode {
        GraphicalLayerNode ILayerableGraphicalNode.ParentLayer { get; set; }
    }
}
