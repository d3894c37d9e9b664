using System;
using System.Drawing;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// What a scale sees after its subtree was updated: the boxes of its leaves in scale
	/// coordinates, the user box, and the labelling state. Scales fit their labels and their layout
	/// from it; another pass follows until a pass can be final.
	/// </summary>
	internal sealed class ScalePostUpdateEventArgs : EventArgs
	{
		private readonly Scale m_scale;
		private readonly PostUpdateEventArgs m_updateArgs;
		private readonly TickmarkDentSet m_tickmarkDentSet;
		private readonly LeafBoundingBoxSet m_labelBoundingBoxes;
		private readonly LeafBoundingBoxSet m_tickmarkAndLabelBoundingBoxes;
		private readonly LeafBoundingBoxSet m_scaleBoundingBoxes;
		private readonly LeafBoundingBoxSet m_scaleWithoutLabelBoundingBoxes;
		private readonly RectangleF m_userBoundingBox;
		private readonly bool m_isLastAllowedPass;

		public ScalePostUpdateEventArgs(Scale scale, PostUpdateEventArgs updateArgs, TickmarkDentSet tickmarkDentSet,
			LeafBoundingBoxSet labelBoundingBoxes, LeafBoundingBoxSet tickmarkAndLabelBoundingBoxes,
			LeafBoundingBoxSet scaleBoundingBoxes, LeafBoundingBoxSet scaleWithoutLabelBoundingBoxes,
			RectangleF userBoundingBoxInScaleCoordinate, bool isLastAllowedPass)
		{
			m_scale = scale;
			m_updateArgs = updateArgs;
			m_tickmarkDentSet = tickmarkDentSet;
			m_labelBoundingBoxes = labelBoundingBoxes;
			m_tickmarkAndLabelBoundingBoxes = tickmarkAndLabelBoundingBoxes;
			m_scaleBoundingBoxes = scaleBoundingBoxes;
			m_scaleWithoutLabelBoundingBoxes = scaleWithoutLabelBoundingBoxes;
			m_userBoundingBox = userBoundingBoxInScaleCoordinate;
			m_isLastAllowedPass = isLastAllowedPass;
		}

		/// <summary>
		/// The update arguments of the scale's root node.
		/// </summary>
		public PostUpdateEventArgs UpdateArgs
		{
			get { return m_updateArgs; }
		}

		/// <summary>
		/// The dents of the scale and its sections, with the label offsets and font factor being
		/// fitted.
		/// </summary>
		public TickmarkDentSet TickmarkDentSet
		{
			get { return m_tickmarkDentSet; }
		}

		/// <summary>
		/// The boxes of the tickmark labels.
		/// </summary>
		public LeafBoundingBoxSet LabelBoundingBoxes
		{
			get { return m_labelBoundingBoxes; }
		}

		/// <summary>
		/// The boxes of the tickmarks and their labels.
		/// </summary>
		public LeafBoundingBoxSet TickmarkAndLabelBoundingBoxes
		{
			get { return m_tickmarkAndLabelBoundingBoxes; }
		}

		/// <summary>
		/// The boxes of everything the scale draws except its indicators.
		/// </summary>
		public LeafBoundingBoxSet ScaleBoundingBoxes
		{
			get { return m_scaleBoundingBoxes; }
		}

		/// <summary>
		/// The same boxes without the tickmark labels.
		/// </summary>
		public LeafBoundingBoxSet ScaleWithoutLabelBoundingBoxes
		{
			get { return m_scaleWithoutLabelBoundingBoxes; }
		}

		/// <summary>
		/// The user box of the gauge, in the coordinates of the scale.
		/// </summary>
		public RectangleF UserBoundingBoxInScaleCoordinate
		{
			get { return m_userBoundingBox; }
		}

		/// <summary>
		/// True when the automatic major step of the scale or of a section changed during this
		/// pass; the tickmarks are then recomputed before labels are fitted.
		/// </summary>
		public bool HasAnyMajorAutoStepComputationModeChanged
		{
			get
			{
				foreach (BaseSection section in m_scale.GetLabeledSections())
				{
					if (section.Tickmarks.HasMajorAutoStepComputationModeChanged)
						return true;
				}
				return false;
			}
		}

		/// <summary>
		/// True when nothing asks for another pass: the step is stable and the label fitting done
		/// so far changed nothing. The last allowed pass is always final.
		/// </summary>
		public bool CanBeFinalPass
		{
			get
			{
				if (m_isLastAllowedPass)
					return true;
				return !HasAnyMajorAutoStepComputationModeChanged &&
					(m_tickmarkDentSet == null || !m_tickmarkDentSet.IsDirty);
			}
		}
	}
}
