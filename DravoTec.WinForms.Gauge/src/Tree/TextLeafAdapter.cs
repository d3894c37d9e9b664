/*
 * Adapts a label to what a text leaf needs. Text, measured size and both alignments are fixed at
 * construction, while color and font are read from the label on each access, so later changes to
 * those two label properties show up.
 */
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class TextLeafAdapter : ITextLeafAdapter
	{
		readonly LabelAttributes m_label;
		readonly string m_displayedText;
		readonly StringAlignment m_alignment;
		readonly StringAlignment m_lineAlignment;
		readonly SizeF m_displayedTextSize;
		
		/// <summary>
		/// The size is taken as given and not checked against the text, so the caller must pass the
		/// size measured for this text and the label's font.
		/// </summary>
		public TextLeafAdapter(LabelAttributes label, string displayedText, SizeF displayedTextSize, StringAlignment alignment, StringAlignment lineAlignment)
		{
			m_label = label;
			m_lineAlignment = lineAlignment;
			m_alignment = alignment;
			m_displayedText = displayedText;
			m_displayedTextSize = displayedTextSize;
		}

		#region ITextLeafAdapter Membres

		public Color FontColor
		{
			get { return m_label.Color; }
		}

		public string DisplayedText
		{
			get { return m_displayedText; }
		}

		public SizeF DisplayedTextSize
		{
			get { return m_displayedTextSize; }
		}

		public StringAlignment Alignment
		{
			get { return m_alignment; }
		}

		public StringAlignment LineAlignment
		{
			get { return m_lineAlignment; }
		}

		public GaugeFont Font
		{
			get { return m_label.Font; }
		}

		#endregion
	}

}
