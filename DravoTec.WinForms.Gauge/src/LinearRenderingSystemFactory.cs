/*
 * Builds linear rendering systems that share one border and take their orientation from it. Also
 * computes a linear border band's thickness from its length, its height and the ratios of its end
 * pieces.
 */
using System;
using System.Drawing;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge
{
	partial class LinearRenderingSystemFactory : IRenderingSystemFactory
	{
		IRenderingBorder m_border;

		public LinearRenderingSystemFactory(IRenderingBorder border)
		{
			m_border=border;
		}

		#region IRenderingSystemFactory Members

		public IRenderingSystem CreateRenderingSystem(ISizeLink contextSize)
		{
			return new LinearRenderingSystem(m_border.Orientation, contextSize, m_border);
		}
		#endregion

		private static float GetMaxRatioBetweenThicknessAndLength(Customization.MetaDataComposite composite)
		{
			Customization.MetaDataLinearBorder linearBorder=composite as Customization.MetaDataLinearBorder;
			// Composites that aren't linear borders fall back to a maximum thickness of 0.6 times
			// the length.
			return linearBorder==null ? 0.6f : linearBorder.MaxRatioBetweenThicknessAndLength;
		}

		public static float ComputeThickness(RectangleF physicalBoundingBox, Customization.MetaDataComposite border)
		{
			float length=physicalBoundingBox.Width;
			float height=physicalBoundingBox.Height;

			float maxThicknessByLength=GetMaxRatioBetweenThicknessAndLength(border)*length;

			float maxRatioBetweenThicknessAndHeight = 0f;
			// With no end pieces the divisor is 1. Otherwise the larger end-piece ratio is used,
			// so the band fits the bigger end.
			if(border.Left.IsEmpty&&border.Right.IsEmpty) {
				maxRatioBetweenThicknessAndHeight=1;
			}
			else {
				maxRatioBetweenThicknessAndHeight=Math.Max(border.Left.IsEmpty ? 0f : border.Left.Ratio, border.Right.IsEmpty ? 0f : border.Right.Ratio);
			}

			// For example, length 1, height 0.5, length ratio 0.6 and end ratio 1.25 give min(0.6,
			// 0.5)/1.25 = 0.4.
			return Math.Min(maxThicknessByLength, height)/maxRatioBetweenThicknessAndHeight;
		}
	}
}
