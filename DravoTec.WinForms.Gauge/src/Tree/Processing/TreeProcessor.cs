/*
 * Walks a graphical tree depth first and passes each leaf and node to the task held in the
 * configuration. Along the way it keeps a z-order counter, a stack of clipping contexts, and the
 * node currently registered for optimized invalidation. The public ProcessTree overload that takes
 * layers stores the target graphics and the gauge bitmap, then goes through the layers in order.
 * Layers that are still clean are taken from cached snapshots. From the first layer that needs
 * work onward, each layer is walked again and may get a new cache. The recursive ProcessTree does
 * the walk itself. It repeats a node while the task's PostProcessTreeNode returns true, and it
 * reaches inner gauges by following a node's parent layer.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
    class TreeProcessor
    {
        /// <summary>
        /// Counts every item visited since construction. It is never reset, so its value keeps
        /// rising across walks made by the same processor.
        /// </summary>
        int m_zorder;
        /// <summary>
        /// An entry is pushed for an item that has a clipping item and popped once that item is
        /// finished, so the stack follows the nesting along the current path.
        /// </summary>
        ClippingRegionStack m_clippingStack;
        /// <summary>
        /// Node permettant de savoir si le subTreeArbre a déja été enregistré ou pas.
        /// </summary>
        GraphicalNode m_currentSubTreeRegisteredForOptimizedInvalidation;
        TreeProcessorConfiguration m_config;
        /// <summary>
        /// Holds the node whose PostProcessTreeNode asked for another pass. It stays set until a
        /// pass of that node returns false.
        /// </summary>
        GraphicalNode m_currentTreeNodeBetweenReprocessed;
        /// <summary>
        /// This and the next two fields are set by the public layered ProcessTree. Inner-gauge
        /// walks started from the recursive ProcessTree reuse them.
        /// </summary>
        GaugeLayerType m_layersToProcess;
        IGraphicsEx m_graphics;
        Bitmap m_gaugeImage;
        int bmpPrefix; //temp variable used to identity png file.
        /// <summary>
        /// Scratch result of SetClippingNode. It is pushed and reset to null straight away, so each
        /// item starts its search with no clipping item.
        /// </summary>
        GraphicalTreeItem m_clippingNode;

        public TreeProcessor(TreeProcessorConfiguration config)
        {
            m_config = config;
            m_zorder = 0;
            m_clippingStack = new ClippingRegionStack();
        }

        public GraphicalNode CurrentSubTreeRegisteredForOptimizedInvalidation
        {
            get
            {
                return m_currentSubTreeRegisteredForOptimizedInvalidation;
            }
        }

        public void IncrementZOrder()
        {
            m_zorder++;
        }

        public int ZOrder
        {
            get
            {
                return m_zorder;
            }
        }

        public ProcessingContextCache Contexts
        {
            get
            {
                return m_config.Contexts;
            }
        }

        public GraphicalNode CurrentTreeNodeBetweenReprocessed
        {
            get
            {
                return m_currentTreeNodeBetweenReprocessed;
            }
        }

        public void SaveBmp(Bitmap source, string suffix)
        {
            // The counter goes up after every save, so repeated saves with the same suffix write
            // to different files.
            source.Save(@"C:\GaugeTrees\" + this.bmpPrefix + "-" + suffix + ".bmp");
            bmpPrefix++;
        }

        public void ProcessTree(GaugeLayers layers, GaugeLayerType layersToProcess, IGraphicsEx graphics, Bitmap gaugeImage)
        {
            m_layersToProcess = layersToProcess;
            m_graphics = graphics;
            m_gaugeImage = gaugeImage;
            this.ProcessTree(layers);
        }

        private void ProcessTree(GaugeLayers layers)
        {
            // When this is true, the current layer and every layer after it are redrawn. With no
            // gauge bitmap it starts true, so every selected layer is walked and no cache is
            // created or drawn.
            bool firstCacheDrawn = m_gaugeImage == null;

            LayerCollection layerCollection = layers.LayerElements;
            int lastCachedIndex = 0;

            for (int i = 0; i < layerCollection.Count; i++)
            {
                ILayerableElement layerElem = layerCollection[i];

                GraphicalLayerRootNode layer = layers.FindLayer(layerElem);

                if ((layer.LayerType & m_layersToProcess) > 0)
                {
                    // Once redrawing has started, later layers drop their caches because the
                    // pixels under them are changing. A cache whose object kind does not match the
                    // layer's cache type is dropped as well.
                    if ((firstCacheDrawn && layer.CachedImage != null) || this.CacheTypeIsInvalid(layer, layerElem))
                    {
                        layer.CachedImage = this.ClearCachedLayer(layer.CachedImage, layerElem.LayerCacheType);
                    }

                    //always reprocess the first layer when drawing cache in case of resizing.
                    bool forceProcessingCurrentLayer = firstCacheDrawn || i == 0;
                    //Layer reprocessing variable.
                    firstCacheDrawn = firstCacheDrawn || layer.Invalidated ||
                        (layer.CachedImage == null && layerElem.LayerCacheType != LayerCacheType.None);

                    // A layer with cache type None loses any cache it still holds.
                    if (layerElem.LayerCacheType == LayerCacheType.None && layer.CachedImage != null)
                    {
                        layer.CachedImage = this.ClearCachedLayer(layer.CachedImage, layerElem.LayerCacheType);
                    }

                    // The flag becomes true at the first layer that is invalidated, or that wants
                    // a cache it does not have. Clean layers before that point are neither drawn
                    // nor walked.
                    if (firstCacheDrawn)
                    {
                        //Gauge must process tree normally during resize operations since all layers have to be redrawn
                        //to avoid overlaped derived elements
                        if (m_gaugeImage != null)
                        {
                            // Any redraw makes the whole-gauge snapshot out of date. It is taken
                            // again after the loop.
                            layers.CachedGaugeImage = null;
                            // A later layer with no cache has no saved background. The layers
                            // since the last cached index are replayed to rebuild it. For example,
                            // with lastCachedIndex 0 and i 3, layers 0, 1 and 2 are drawn from
                            // their caches and walked again.
                            if (!forceProcessingCurrentLayer &&
                                layer.CachedImage == null)
                            {
                                this.DrawPreviousLayers(layers, layerCollection, lastCachedIndex, i);
                            }

                            //if invalidating an inner gauge than each of which of its layer must be invalidated
                            if (layer.CachedImage == null && layer.LayerType == GaugeLayerType.InnerGauge)
                            {
                                this.InvalidateInnerGaugeLayers(layer, layerElem.LayerCacheType);
                            }

                            if (layerElem.LayerCacheType != LayerCacheType.None &&
                                 layer.CachedImage == null && this.ShouldCacheLayer(layerElem, layerCollection))
                            {
                                // The copy is taken before this layer is walked. It therefore
                                // holds what the gauge bitmap shows beneath the layer, which later
                                // passes can draw back.
                                layer.CachedImage = this.CreateCacheImage(layer.CachedImage, layerElem.LayerCacheType, layer.LayerType);
                                lastCachedIndex = i;
                            }

                            if (layer.CachedImage != null)
                            {
                                // Drawing the background cache returns the bitmap to its state
                                // before this layer. The walk below then paints the layer over it.
                                this.DrawCachedLayer(layer.CachedImage, layerElem.LayerCacheType);
                            }
                        }

                        this.ProcessTree(layer);
                        layer.Validate();
                    }
                }
            }

            //Always applying the gaugeImage as cache if cached; can be reprocessed only on OnPlotAreaPaint(Resize).
            if (m_gaugeImage != null)
            {
                if (layers.CachedGaugeImage == null)
                {
                    // Compressed always produces a MemoryStream, so the cast holds.
                    layers.CachedGaugeImage = (MemoryStream)this.CreateCacheImage(layers.CachedGaugeImage, LayerCacheType.Compressed, GaugeLayerType.All);
                }

                // When no layer needed work, this full snapshot is the only thing drawn.
                if (!firstCacheDrawn && layers.CachedGaugeImage != null)
                {
                    this.DrawCachedLayer(layers.CachedGaugeImage, LayerCacheType.Compressed);
                }
            }
        }

        /// <summary>
        /// Returns true when the cache object's kind does not match the cache type. Compressed
        /// expects a MemoryStream and Uncompressed expects a Bitmap. With cache type None or no
        /// cache, it returns false.
        /// </summary>
        private bool CacheTypeIsInvalid(GraphicalLayerRootNode layer, ILayerableElement layerElem)
        {
            if (layerElem.LayerCacheType == LayerCacheType.Compressed)
            {
                return layer.CachedImage != null && !(layer.CachedImage is MemoryStream);
            }
            else if (layerElem.LayerCacheType == LayerCacheType.Uncompressed)
            {
                return layer.CachedImage != null && !(layer.CachedImage is System.Drawing.Bitmap);
            }
			
            return false;
        }

        private object ClearCachedLayer(object cachedImage, LayerCacheType layerNodeType)
        {
            if (layerNodeType == LayerCacheType.Compressed && cachedImage != null && cachedImage is MemoryStream)
            {
                ((MemoryStream)cachedImage).Close();
            }
            // Always returns null, so callers assign the result to drop the cache. Only a
            // compressed stream is closed.
            return null;
        }

        private void DrawPreviousLayers(GaugeLayers layers, LayerCollection layerCollection, int lastCachedIndex, int i)
        {
            // Replays each layer from lastCachedIndex up to i-1. Each one is first drawn from its
            // own cache, if it has one, then invalidated, walked and validated again.
            for (int j = lastCachedIndex; j < i; j++)
            {
                ILayerableElement prevLayerElem = layerCollection[j];
                GraphicalLayerRootNode prevLayer = layers.FindLayer(prevLayerElem);
                this.DrawCachedLayer(prevLayer.CachedImage, prevLayerElem.LayerCacheType);

                prevLayer.Invalidate();
                this.ProcessTree(prevLayer);
                prevLayer.Validate();
            }
        }

        private void DrawCachedLayer(object cache, LayerCacheType cacheType)
        {
            Bitmap cachedBmp = null;
            if (cache != null)
            {
                if (cacheType == LayerCacheType.Compressed)
                {
                    MemoryStream layerMemStream = (MemoryStream)cache;
                    // Rewinds the stream, because saving or an earlier decode leaves the position
                    // at its end.
                    layerMemStream.Seek(0, SeekOrigin.Begin);
                    cachedBmp = (Bitmap)System.Drawing.Bitmap.FromStream(layerMemStream);
                }
                else if (cacheType == LayerCacheType.Uncompressed)
                {
                    cachedBmp = (Bitmap)cache;
                }
            }

            if (cachedBmp != null)
            {
                this.DrawImage(cachedBmp);
                if (cacheType == LayerCacheType.Compressed)
                {
                    // Only the bitmap decoded here is disposed. An uncompressed cache is still
                    // owned by its layer.
                    cachedBmp.Dispose();
                }
            }
        }

        private object CreateCacheImage(object previousCache, LayerCacheType cacheType, GaugeLayerType layerType)
        {
            // Requires m_gaugeImage to be set. Compressed stores a PNG in a new stream, and any
            // other type stores a Bitmap copy.
            this.ClearCachedLayer(previousCache, cacheType);
            if (cacheType == LayerCacheType.Compressed)
            {
                previousCache = new MemoryStream();
                m_gaugeImage.Save((MemoryStream)previousCache, ImageFormat.Png);
            }
            else
            {
                previousCache = new Bitmap(m_gaugeImage);
            }
            return previousCache;
        }

        private bool ShouldCacheLayer(ILayerableElement element, LayerCollection collection)
        {
            // Caches the first layer, the last layer, and any layer followed by one with cache
            // type None. For example, with types [C, C, C, None, C], indices 0, 2 and 4 qualify;
            // index 3 is never cached, since the caller excludes type None.
            int index = collection.IndexOf(element);
            if (index == 0)
            {
                return true;
            }

            if (collection.Count == (index + 1) || collection[index + 1].LayerCacheType == LayerCacheType.None)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Invalidate the Inner gauge layer set for reprocessing.
        /// </summary>
        /// <param name="innerGaugeItem"></param>
        /// <param name="cacheType"></param>
        private void InvalidateInnerGaugeLayers(GraphicalTreeItem innerGaugeItem, LayerCacheType cacheType)
        {
            // Only layer nodes are searched. A direct child that starts a new tree over a base
            // element item leads, through its parent layer's element, to an inner gauge. Every
            // root layer of that gauge is invalidated and loses its cache.
            if (innerGaugeItem is GraphicalLayerNode)
            {
                GraphicalLayerNode layerNode = (GraphicalLayerNode)innerGaugeItem;
                foreach (ILayerableGraphicalNode node in layerNode.Items)
                {
                    GraphicalNode gnode = node as GraphicalNode;
                    if (gnode.StartNewTree && node.ParentLayer != null && gnode.UnderlyingElement is DravoTec.WinForms.Gauge.Primitives.BaseElementItem)
                    {
                        GaugeLayers innerLayer = ((InnerBaseGauge)node.ParentLayer.UnderlyingElement).GetInnerGauge().Layers;
                        if (innerLayer != null)
                        {
                            foreach (GraphicalLayerRootNode rootLayer in innerLayer)
                            {
                                rootLayer.Invalidate();
                                rootLayer.CachedImage = this.ClearCachedLayer(rootLayer.CachedImage, cacheType);
                            }
                        }
                    }
                }
            }
        }

        private void DrawImage(Image layer)
        {
            // Resets the transform so the cached image lands at device origin (0,0). The saved
            // state is then restored for later drawing.
            object layersTransformedState = m_graphics.Save();
            m_graphics.ResetTransform();
            m_graphics.DrawImage(layer, 0, 0);
            m_graphics.Restore(layersTransformedState);
        }

        /// <summary>
        /// Main method used to redraw all the gauge and it's inner gauges.
        /// </summary>
        /// <param name="parentNode"></param>
        public void ProcessTree(GraphicalTreeItem parentNode)
        {
            // The two type checks are independent, so an item of both kinds goes through both
            // branches.
            if (parentNode is GraphicalLayerNode)
            {
                GraphicalLayerNode parentLayer = (GraphicalLayerNode)parentNode;
                foreach (ILayerableGraphicalNode node in parentLayer.Items)
                {
                    this.ProcessTree((GraphicalTreeItem)node);
                }

                parentLayer.Validate();
            }
            

            if (parentNode is GraphicalNode)
            {
                GraphicalNode parentTree = (GraphicalNode)parentNode;

                if (m_config.Task is DrawingTask)
                {
                    //For inner gauges, normal treeTrasversal is not necessary, since Graphics.Save and Restore(InnerGauge Layers transform) is called above in
                    //InvalidateInnerGaugeLayers. We Only need to go through the gauge container tree.
                    ILayerableGraphicalNode innerLayerNode = parentTree;
                    if (parentTree.StartNewTree && innerLayerNode.ParentLayer != null && parentTree.UnderlyingElement is DravoTec.WinForms.Gauge.Primitives.BaseElementItem)
                    {
                        // Calls the private layered ProcessTree, so the inner gauge draws into the
                        // same graphics and bitmap with the layer mask stored by the outer call.
                        // This node's own children are skipped.
                        this.ProcessTree(((InnerBaseGauge)innerLayerNode.ParentLayer.UnderlyingElement).GetInnerGauge().Layers);
                        return;
                    }
                }

                // Set when an item suspends clipping, and cleared once that item is done.
                bool ignoreClippingAfterCurrentItem = false;
                foreach (GraphicalTreeItem treeItem in parentTree.Items)
                {
                    IProcessingContext context = m_config.Contexts[treeItem];

                    // Incremented before the task sees the item, so on a new processor the first
                    // item reports ZOrder 1.
                    m_zorder++;

                    // Finds the nearest item, either this one or an ancestor, whose clipping
                    // applies to drawing. Its context is pushed only for the duration of this
                    // item.
                    this.SetClippingNode(treeItem);

                    bool hasPushed = m_clippingNode != null;
                    if (hasPushed)
                    {
                        m_clippingStack.Push(m_config.Contexts[m_clippingNode]);
                        m_clippingNode = null;
                    }

                    if (treeItem.IgnoreClipping)
                    {
                        m_clippingStack.IgnoreCurrentClippings();
                        ignoreClippingAfterCurrentItem = true;
                    }

                    if (treeItem is GraphicalLeaf)
                    {
                        if (treeItem.Visible)
                        {
                            Region clippingRegion = null;

                            if (!m_config.IgnoreClipping)
                            {
                                // A context builds its region only once. A context that already
                                // holds a region keeps it.
                                if (!context.IsClippingRegionDefined)
                                {
                                    clippingRegion = m_clippingStack.CreateClippingRegion(context);
                                    context.DefineClippingRegion(clippingRegion);
                                }
                            }

                            m_config.Task.ProcessLeaf((GraphicalLeaf)treeItem, context, this);

                            // Only a region built in this call is disposed.
                            if (clippingRegion != null)
                            {
                                clippingRegion.Dispose();
                            }
                        }
                    }
                    else if (treeItem is GraphicalNode)
                    {
                        bool hasToBeProcessAgain = false;

                        do
                        {
                            GraphicalNode node = (GraphicalNode)treeItem;
                            bool mustUnregisterWhenRedrawed = false;

                            // Only the outermost registered node takes the slot. Registered nodes
                            // nested inside its subtree do not replace it.
                            if (node.RegisterForOptimizedInvalidation && this.CurrentSubTreeRegisteredForOptimizedInvalidation == null)
                            {
                                m_currentSubTreeRegisteredForOptimizedInvalidation = node;
                                mustUnregisterWhenRedrawed = true;
                            }

                            bool processChildren = m_config.Task.ProcessTreeNode(node, context, this);

                            if (processChildren)
                            {
                                // Invisible nodes still go through ProcessTreeNode and
                                // PostProcessTreeNode, but their children are not walked.
                                if (treeItem.Visible)
                                {
                                    this.ProcessTree(node);
                                }
                            }

                            hasToBeProcessAgain = m_config.Task.PostProcessTreeNode(node, context, this);

                            if (hasToBeProcessAgain)
                            {
                                m_currentTreeNodeBetweenReprocessed = node;
                            }
                            else if (m_currentTreeNodeBetweenReprocessed == node)
                            {
                                m_currentTreeNodeBetweenReprocessed = null;
                            }

                            if (mustUnregisterWhenRedrawed)
                            {
                                // The slot is released after every pass. On a repeated pass, the
                                // node takes it again.
                                m_currentSubTreeRegisteredForOptimizedInvalidation = null;
                            }
                        }
                        while (hasToBeProcessAgain); // this loops in case the item asks to be updated again during its "PostProcessTreeNode" method
                    }

                    if (ignoreClippingAfterCurrentItem)
                    {
                        // Clippings are re-enabled before the pop, so the next sibling starts with
                        // normal clipping.
                        m_clippingStack.EnableAllClippings();
                        ignoreClippingAfterCurrentItem = false;
                    }

                    if (hasPushed)
                    {
                        m_clippingStack.Pop();
                    }
                }
            }
        }

        private void SetClippingNode(GraphicalTreeItem node)
        {
            // Climbs through the parents until an item with drawing clipping is found. When the
            // root is passed, m_clippingNode stays null. When the configuration ignores clipping,
            // no item is ever chosen.
            if (node != null)
            {
                if (node.Clipping != null && node.Clipping.Type != TreeItemClippingType.UseClippingAreaToInvalidateTreeOnly && !m_config.IgnoreClipping)
                {
                    m_clippingNode = node;
                }
                else
                {
                    this.SetClippingNode(node.Parent);
                }
            }
        }
    }
}
