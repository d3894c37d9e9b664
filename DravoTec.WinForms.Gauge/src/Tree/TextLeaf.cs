/*
 * Draws one text label described by an adapter and supplies its hit-test zone and shadow outline.
 * The hit zone is a rectangle of the adapter's measured text size, placed by the alignments and
 * the extra offset. It is computed lazily and reset whenever the offset changes, and OnUpdate
 * makes sure it exists after each update. Drawing and the shadow path both apply LocalTransform,
 * which combines the extra offset with ShareUtils' inverted matrix.
 */
using SysaVo.WinForms.Internal;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal sealed class TextLeaf : GraphicalLeaf
	{
		ITextLeafAdapter m_adapter;
		PointF m_extraLocalOffset;
		GraphicsPath m_hitZone;

		GraphicsPath m_shadowPath;
		
		public TextLeaf(DravoTec.WinForms.Gauge.HitDetection.IHitTestTarget descriptive, ITextLeafAdapter adapter)
			: base(descriptive)
		{
			m_adapter = adapter;
			// An empty path marks the hit zone as not yet computed.
			m_hitZone = new GraphicsPath();
		}

		public override void Dispose()
		{
			if (m_shadowPath != null)
			{
				m_shadowPath.Dispose();
			}
		}


		public override GraphicsPath ShadowPath
		{
			get
			{
				// Built once from the text outline at the origin, using the same format as
				// drawing, then moved by the local transform.
				if (m_shadowPath == null)
				{
					m_shadowPath = new GraphicsPath();
					StringFormat sf = CreateStringFormat();
					m_shadowPath.AddString(m_adapter.DisplayedText, m_adapter.Font.FontFamily, (int)m_adapter.Font.FontStyle, m_adapter.Font.GdiFont.Size, PointF.Empty, sf);
					sf.Dispose();
					Matrix m = LocalTransform;
					m_shadowPath.Transform(m);
					m.Dispose();
				}

				return m_shadowPath;
			}
		}

		public ITextLeafAdapter Adapter
		{
			get
			{
				return m_adapter;
			}
		}


		public PointF ExtraLocalOffset
		{
			get
			{
				return m_extraLocalOffset;
			}
			set
			{
				// Emptying the path makes the next bounding-box request or update rebuild it at
				// the new offset.
				m_hitZone.Reset();
				m_extraLocalOffset = value;
			}
		}

		public RectangleF GetBoundingBox()
		{
			ComputeBoundingBox();
			return m_hitZone.GetBounds();
		}

		private void ComputeBoundingBox()
		{
			// A non-empty path means the zone is already current.
			if (m_hitZone.PointCount != 0)
			{
				return;
			}

			StringAlignment lineAlign;

			// Line alignment is mirrored (Far becomes Near, Near becomes Far, Center stays) to
			// match the negated vertical offset used below.
			if (m_adapter.LineAlignment == StringAlignment.Center)
			{
				lineAlign = StringAlignment.Center;
			}
			else
			{
				if (m_adapter.LineAlignment == StringAlignment.Far)
				{
					lineAlign = StringAlignment.Near;
				}
				else
				{
					lineAlign = StringAlignment.Far;
				}
			}

			Offseter ofs = new Offseter(m_adapter.Alignment, lineAlign, m_adapter.DisplayedTextSize);
			PointF ofsPt = ofs.Offset;

			// Example: an offset of (-20, 5) and a text size of 40×10 place the rectangle at (-20,
			// -5), sized 40×10.
			m_hitZone.AddRectangle(new RectangleF(new PointF(ofsPt.X, -ofsPt.Y), m_adapter.DisplayedTextSize));

			if (m_extraLocalOffset != PointF.Empty)
			{
				Matrix t = new Matrix();
				t.Translate(m_extraLocalOffset.X, m_extraLocalOffset.Y);
				m_hitZone.Transform(t);
				t.Dispose();
			}
		}

		public override void OnUpdate(UpdateEventArgs e)
		{
			base.OnUpdate(e);
			ComputeBoundingBox();	
		}

		public override GraphicsPath[] HitTestPaths
		{
			get
			{
				// The array holds the live hit-zone path, not a copy.
				GraphicsPath[] paths = new GraphicsPath[1];
				paths[0] = m_hitZone;

				return paths;
			}
		}

		Matrix LocalTransform
		{
			get
			{
				// With Prepend, points pass through the inverted matrix first and the extra-offset
				// translation second. The caller disposes the result.
				Matrix matrix = new Matrix();
				if (m_extraLocalOffset != PointF.Empty)
				{
					matrix.Translate(m_extraLocalOffset.X, m_extraLocalOffset.Y);
				}

				using (Matrix m = ShareUtils.CreateInvertedMatrix())
				{
					matrix.Multiply(m, MatrixOrder.Prepend);
				}

				return matrix;
			}
		}

		StringFormat CreateStringFormat()
		{
			StringFormat sf = new StringFormat();
			sf.FormatFlags = StringFormatFlags.NoWrap | StringFormatFlags.NoClip;
			sf.Alignment = m_adapter.Alignment;
			sf.LineAlignment = m_adapter.LineAlignment;

			return sf;
		}

		protected override void PostDraw(IGraphicsEx g)
		{
			object o = g.Save();
			using (Matrix m = LocalTransform)
			{
				using (Brush b = new System.Drawing.SolidBrush(m_adapter.FontColor))
				{
					using (StringFormat sf = CreateStringFormat())
					{
						g.MultiplyTransform(m, MatrixOrder.Prepend);
						
						if (m_adapter.Font.Size == GaugeFontSize.Fixed)
						{
							g.Smooth = SmoothFlags.Px;
						}

						float limit = ShareUtils.ComputePixelSize(AssemblySettings.Current.CriticalPixelSize, g.Transform);

						// Text is skipped only when the font is not fixed and both the measured
						// width and height are below the limit. For example, with a limit of 4, a
						// 3×10 label is still drawn because its height reaches the limit.
						if ((m_adapter.Font.Size == GaugeFontSize.Fixed) || !(m_adapter.DisplayedTextSize.Height < limit) || !(m_adapter.DisplayedTextSize.Width < limit))
						{
							g.DrawString(m_adapter.DisplayedText, m_adapter.Font.GdiFont, b, 0, 0, sf);
						}
					}
				}
			}
			// Restoring the saved state undoes the prepended local transform.
			g.Restore(o);
		}
	}
}
