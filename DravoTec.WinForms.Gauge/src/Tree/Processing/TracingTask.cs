/*
 * Builds an XML description of the graphical tree while the processor visits it: each node and
 * leaf becomes an element named after its runtime type, nested under its parent's element.
 * Elements carry the item's non-default placement values, its visibility, its element type and,
 * for leaves, details of the hit target. A leading XML comment records the initial transform and,
 * when SaveXml runs, the item and node counts.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Collections;
using System.Xml;
using System.Diagnostics;
using System.IO;

namespace DravoTec.WinForms.Gauge.Tree.Processing
{
	internal sealed class TracingTask: IProcessingTask
	{
		private XmlDocument m_document;
		/// <summary>
		/// Maps each visited tree item to its XML element so that a child can find its parent's
		/// element.
		/// </summary>
		private Hashtable m_treeItemsHash;
		private XmlComment m_comment;

		#region Constructors and execute methods
		/// <summary>
		/// Constructor.
		/// </summary>
		public TracingTask(Matrix transform)
		{		
			// Create the document and it's comment nodes
			m_document = new XmlDocument();

			// Create the comment
			m_comment = m_document.CreateComment("The xml file is a representation of the underlying graphical tree which is used to render the gauge." + Environment.NewLine);
			m_comment.AppendData(string.Format("Initial Transform: {0}{1}", GaugeUtils.OutputMatrix(transform), Environment.NewLine));


			// The comment goes in first and the Tree element second, so the Tree element is
			// ChildNodes[1] of the document, which ProcessGraphicalTreeItem relies on.
			m_document.AppendChild(m_comment);

			// Create the root element
			XmlNode gaugeTree = m_document.CreateNode(XmlNodeType.Element, "Tree", "Gauge");
			m_document.AppendChild(gaugeTree);

			// Create the TreeNode / XmlNode Dictionary
			m_treeItemsHash = new Hashtable();
		}

		private void AddAttribute(XmlNode xmlNode, string name, object value)
		{
			XmlNode attribute = m_document.CreateNode(XmlNodeType.Attribute, name, null);
			// A null value is written as the text "null"; any other value goes through ToString,
			// so numbers follow the current culture.
			attribute.Value = ((value == null) ? "null" : value.ToString());

			xmlNode.Attributes.SetNamedItem(attribute);
		}


		private void ProcessGraphicalTreeItem(GraphicalTreeItem item)
		{
			// Create element
			XmlNode currentNode = m_document.CreateNode(XmlNodeType.Element, item.GetType().Name, null);

            // Create attributes or child nodes
			if (item.Size != 1.0F)
			{
				// Size is written only when it is not 1, and radial location and offset only when
				// they are not empty, while Visible is always written.
				AddAttribute(currentNode, "Size", item.Size);
			}

			if (item.RadialLocation != RadialPoint.Empty)
			{
				AddAttribute(currentNode, "Radius", item.RadialLocation.Radius);
				AddAttribute(currentNode, "Angle", item.RadialLocation.Angle);
			}

			if (item.Offset != PointF.Empty)
			{
				AddAttribute(currentNode, "X", item.Offset.X);
				AddAttribute(currentNode, "Y", item.Offset.Y);
			}

			AddAttribute(currentNode, "Visible", item.Visible);

			if (item.UnderlyingElement != null)
			{
				AddAttribute(currentNode, "Element", item.UnderlyingElement.GetType().Name);
			}

			if (item is GraphicalLeaf)
			{
				GraphicalLeaf leaf = (GraphicalLeaf)item;
			    DravoTec.WinForms.Gauge.HitDetection.IHitTestTarget hitTarget = leaf.Target;
				if (hitTarget != null)
				{
					XmlNode hitTargetNode = m_document.CreateNode(XmlNodeType.Element, "HitTarget", null);
					AddAttribute(hitTargetNode, "Type", hitTarget.GetType().Name);
					AddAttribute(hitTargetNode, "ToString", hitTarget.ToString());
					AddAttribute(hitTargetNode, "ToolTip", hitTarget.DisplayedToolTip);
					currentNode.AppendChild(hitTargetNode);
				}
			}

			// Insert it in the dictionary
			m_treeItemsHash[item] = currentNode;
			
			// Find the current parent node, and add the curentNode to it
			XmlNode parent;			
			// An item whose parent is missing or not yet recorded is attached to the root Tree
			// element.
			if ((item.Parent != null) && (m_treeItemsHash.Contains(item.Parent)))
				parent = (XmlNode)m_treeItemsHash[item.Parent];
			else
				parent = m_document.ChildNodes[1]; //Root

			(parent).AppendChild(currentNode);
        }


		bool IProcessingTask.ProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			// The node is handled before the walk descends, so its element exists when its
			// children look for it.
			ProcessGraphicalTreeItem(node);

			return true; //Always descend
		}

		bool IProcessingTask.PostProcessTreeNode(GraphicalNode node, IProcessingContext context, TreeProcessor processor)
		{
			return false;
		}

		void IProcessingTask.ProcessLeaf(GraphicalLeaf leaf, IProcessingContext context, TreeProcessor processor)
		{
			ProcessGraphicalTreeItem(leaf);
		}

		#endregion

		#region Implementation
		public void SaveXml(string fileName)
		{
			// Create statistics data
			int nbNodes = 0;
			// Counts the nodes among the recorded items; leaves make up the rest of the total.
			foreach (DictionaryEntry de in m_treeItemsHash)
			{
				if (de.Key is GraphicalNode)
					nbNodes++;
			}			
			// The counts are appended to the same comment on every call, so saving twice repeats
			// these lines.
			m_comment.AppendData(string.Format("Total # of items: {0}{1}", m_treeItemsHash.Count, Environment.NewLine));
			m_comment.AppendData(string.Format("Total # of nodes: {0}{1}", nbNodes, Environment.NewLine));

   			

			// If it fails, at least closes the file
			try
			{
				// FileMode.Create overwrites an existing file; a failure while opening or writing
				// is only written to the trace output and is not rethrown.
				using (FileStream fs = File.Open(fileName, FileMode.Create, FileAccess.Write, FileShare.None))
				{
					// Save doc to file
					m_document.Save(fs);
				}
			}
			catch(Exception ex)
			{
				Trace.WriteLine("Writing the tree failed. Exception: " + ex.Message);
			}
		}


		public TreeProcessor CreateProcessor(ProcessingContextCache contexts)
		{
			TreeProcessorConfiguration configuration = new TreeProcessorConfiguration(contexts, this);
			// Both flags are set, as for the bounding-box task.
			configuration.IgnoreClipping = configuration.IgnorePass = true;

			return new TreeProcessor(configuration);
		}
		
		#endregion

	}
}
