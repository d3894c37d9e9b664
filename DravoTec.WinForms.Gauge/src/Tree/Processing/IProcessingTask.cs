namespace DravoTec.WinForms.Gauge.Tree.Processing {
	/// <summary>
	/// Represents a task that is used in the graphical tree processing
	/// </summary>
    internal interface IProcessingTask {
		/// <summary>
		/// Processes a leaf of the graphical tree
		/// </summary>
		/// <param name="leaf">Leaf being processed</param>
		/// <param name="context">Context in which the leaf is processed</param>
		/// <param name="processor">Processor containing the tree</param>
        void ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor);

		/// <summary>
		/// Processes a node of a graphical tree
		/// </summary>
		/// <param name="node">Node being rendered</param>
		/// <param name="context">Context in which the node is processed</param>
		/// <param name="processor">Processor containing the tree</param>
        /// <returns>A boolean value indicating whether the children of this node should be processed as well</returns>
        bool ProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor);

		/// <summary>
		/// Post-processes a node of a graphical tree
		/// </summary>
        bool PostProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor);

		/// <summary>
		/// Creates a processing instance from a processing cache
		/// </summary>
		TreeProcessor CreateProcessor(ProcessingContextCache contexts);
    }
}
