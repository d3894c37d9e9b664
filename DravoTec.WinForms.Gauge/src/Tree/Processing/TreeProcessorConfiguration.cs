/*
 * Holds what a TreeProcessor reads: the task it calls back, the cache of processing contexts
 * looked up per tree item, and flags. Only the task and the cache are fixed at construction. The
 * flags start false, and CreateProcessor sets them before building the processor.
 */
namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	class TreeProcessorConfiguration
	{
		bool m_ignoreClipping;
		bool m_ignorePass;
		IProcessingTask m_task;
		ProcessingContextCache m_contexts;

        public GaugeLayerType LayersToProcess = GaugeLayerType.All;

		public TreeProcessorConfiguration(ProcessingContextCache contexts, IProcessingTask task)
		{
			m_task = task;
			m_contexts = contexts;
		}

		public bool IgnorePass
		{
			get
			{
				return m_ignorePass;
			}
			set
			{
				m_ignorePass = value;
			}
		}

		public bool IgnoreClipping
		{
			get
			{
				return m_ignoreClipping;
			}
			set
			{
				m_ignoreClipping = value;
			}
		}

		public IProcessingTask Task
		{
			get
			{
				return m_task;
			}
		}

		public ProcessingContextCache Contexts
		{
			get
			{
				return m_contexts;
			}
		}
	}
}
