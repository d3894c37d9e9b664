/*
 * Draws a fixed text string in black Arial, centred on the current origin. PostDraw saves the
 * graphics state, prepends the matrix from ShareUtils.CreateInvertedMatrix, draws, then restores
 * the state.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class BasicTextLeaf : GraphicalLeaf
	{
		private readonly string   m_text;
		private readonly float    m_size;

		public BasicTextLeaf(string text, float size)
		{
			m_size = size;
			m_text = text;
		}
		
		protected override void PostDraw(IGraphicsEx g)
		{
			object graphState = g.Save();

			using(Matrix m = ShareUtils.CreateInvertedMatrix())
			{
				g.MultiplyTransform(m, MatrixOrder.Prepend);

				// GraphicsUnit.World makes m_size an em height in the current transformed units,
				// so the text scales with the gauge transform rather than staying a fixed point
				// size.
				using(Font textFont = new Font("Arial", m_size, GraphicsUnit.World))
				{
					using (StringFormat sf = new StringFormat())
					{
						sf.Alignment = StringAlignment.Center;
						sf.LineAlignment = StringAlignment.Center;
						g.DrawString(m_text, textFont, Brushes.Black, 0, 0, sf);
					}
				}
			}

			// Restoring removes the prepended matrix, so later drawing uses the caller's transform
			// again.
			g.Restore(graphState);
		}
	}
}
