/*
 * Animates labeled, half-transparent ellipses that glide across a control. Each instance moves one
 * ellipse one pixel per timer tick, restarts it from a new edge once it has fully left the
 * control, and after 100 ticks may start one child with one fewer level, so a level count of n
 * gives a chain of up to n+1 ellipses. Static counters shared by every instance pick the next
 * text, color and direction, so each reset by any instance advances the sequence for all of them.
 * Paint draws this ellipse and then recurses into the child.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.Reflection;
using System.Drawing.Text;

namespace DravoTec.WinForms.Gauge.UI
{
	internal class AboutAnimation : IDisposable
	{
		private Color m_colorCurrentBack;
		private Color m_colorCurrentText;
		private int m_nCurrentFontSize;
		/// <summary>
		/// 0 moves right, 1 down, 2 left and 3 up; Animate and Paint both switch on this value.
		/// </summary>
		private int m_nMovingDirection;
		private Rectangle m_rectCurrent;
		private string m_sCurrentText;
		private ITimerTip m_timerAnimation;

		private int m_nIteration;
		private int m_nLevels;
		
		private readonly Control m_control;
		private AboutAnimation m_animatorChild;

		/// <summary>
		/// Static, so every instance advances the same text index, which also picks the background
		/// color.
		/// </summary>
		private static int m_nNextName;
		private static int m_nNextColor;
		private static int m_nNextDirection;
		private const int RectWidth = 150;
		private const int RectHeight = 50;
		private const int AnimationStep = 1;

		/// <summary>
		/// Entries pair by index with m_sText, so both arrays need the same length; alpha 128 keeps
		/// the shapes half transparent.
		/// </summary>
		private readonly Color[] m_colors =  new Color[] {Color.FromArgb(128,81,121, 214),
                                                          Color.FromArgb(128, Color.Olive), 
                                                          Color.FromArgb(128, Color.LightBlue), 
                                                          Color.FromArgb(128,Color.Salmon), 
                                                          Color.FromArgb(128, Color.PaleGoldenrod), 
                                                          Color.FromArgb(128, Color.Orange)};

		private readonly string[] m_sText = new string[] { 
      new AssemblyInformationProvider(typeof(AboutAnimation).Assembly).Product, 
      "MartaL", 
      "OttoB", 
      "NinaF", 
      "HugoD", 
      "LenaW" };

		public AboutAnimation(Control control, int nLevels)
		{
			m_nLevels = nLevels;
			m_control = control;
			new Random();
            // Set before ResetAnimation, which reads its width or height to place the shape just
            // off the left or top edge.
            m_rectCurrent = new Rectangle(0, 0, RectWidth, RectHeight);
			ResetAnimation();		
			// 40 ms per tick at one pixel per step moves a shape 25 pixels per second.
			m_timerAnimation = new TimerTip(new EventHandler(Animate), 40);
			m_timerAnimation.StartTimer();
		}

		private void ResetAnimation()
		{
			m_nIteration = 0;
			Random r = new Random();
			m_nMovingDirection  = m_nNextDirection;
			switch (m_nMovingDirection)
			{
			case 0:
                // r.Next needs a non-negative bound, so the control must be at least 50 high for
                // cases 0 and 2 and at least 150 wide for cases 1 and 3.
                m_rectCurrent = new Rectangle(-m_rectCurrent.Width, r.Next(m_control.Height - RectHeight), RectWidth, RectHeight);
				break;
			case 1:
                m_rectCurrent = new Rectangle(r.Next(m_control.Width - RectWidth), -m_rectCurrent.Height, RectWidth, RectHeight);
				break;
			case 2:
                m_rectCurrent = new Rectangle(m_control.Width, r.Next(m_control.Height - RectHeight), RectWidth, RectHeight);
				break;
			case 3:
                m_rectCurrent = new Rectangle(r.Next(m_control.Width - RectWidth), m_control.Height, RectWidth, RectHeight);
				break;
			}

			m_colorCurrentBack = m_colors[m_nNextName];
			m_colorCurrentText = Color.FromArgb(255,0,0,0);
            // The first text gets the smaller 8-point font.
            m_nCurrentFontSize = m_nNextName == 0 ? 8 : 16;
			m_sCurrentText = m_sText[m_nNextName];
			
			// Example: with six texts, index 5 wraps to 0, while the direction cycles 0, 1, 2, 3,
			// 0.
			m_nNextName = (m_nNextName+1)%m_sText.Length;
			m_nNextColor++;
			m_nNextDirection = (m_nNextDirection+1)%4;
		}

		private void Animate(object myObject, EventArgs myEventArgs)
		{			
			// This fires exactly on tick 100 and at most once, because m_animatorChild stays set;
			// the child reads the same static counters and so takes the next text and direction.
			if (m_nLevels > 0 && m_animatorChild == null && m_nIteration == 100)
			{
				m_animatorChild = new AboutAnimation(m_control, m_nLevels-1);
			}

			// A shape that only touches an edge still gives a zero-width, non-empty intersection,
			// so it starts moving from just outside. For example, a shape moving right on a
			// 300-wide control resets once X reaches 301.
			if (Rectangle.Intersect(m_control.ClientRectangle, m_rectCurrent).IsEmpty)
			{
				ResetAnimation();
				m_control.Refresh();
				return;
			}

			m_nIteration++;
			switch (m_nMovingDirection)
			{
			case 0:
				m_rectCurrent.X += AnimationStep;
				break;
			case 1:
				m_rectCurrent.Y += AnimationStep;
				break;
			case 2:
				m_rectCurrent.X -= AnimationStep;
				break;
			case 3:
				m_rectCurrent.Y -= AnimationStep;
				break;
			}
			
			// Only the last animator in the chain refreshes on a normal step, and since Paint
			// recurses into children, one refresh per tick redraws the whole chain.
			if (m_animatorChild == null)
			{
				m_control.Refresh();
			}
		}

		public void Paint(Graphics g)
		{
			g.SmoothingMode = SmoothingMode.AntiAlias;
			g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault;

            int xArrow, yArrow;
            int xArrowEnd, yArrowEnd;
            switch (m_nMovingDirection)
            {
                case 0:// left
                    // In every case the line trails behind the shape, on the side it came from,
                    // and is half the control's width or height long.
                    xArrow = m_rectCurrent.Left - m_control.Width / 2;
                    yArrow = (m_rectCurrent.Top + m_rectCurrent.Bottom) / 2;
                    xArrowEnd = m_rectCurrent.Left;
                    yArrowEnd = yArrow;
                    break;
                case 1:// up
                    xArrow = (m_rectCurrent.Left + m_rectCurrent.Right) / 2;
                    yArrow = m_rectCurrent.Top - m_control.Height / 2;
                    xArrowEnd = xArrow;
                    yArrowEnd = m_rectCurrent.Top;
                    break;
                case 2:// right
                    xArrow = m_rectCurrent.Right;
                    yArrow = (m_rectCurrent.Top + m_rectCurrent.Bottom) / 2;
                    xArrowEnd = m_rectCurrent.Right + m_control.Width / 2;
                    yArrowEnd = yArrow;
                    break;
                default: // Down
                    xArrow = (m_rectCurrent.Left + m_rectCurrent.Right) / 2;
                    yArrow = m_rectCurrent.Bottom + m_control.Height / 2;
                    xArrowEnd = xArrow;
                    yArrowEnd = m_rectCurrent.Bottom;
                    break;
            }

            using (Pen pen = new Pen(m_colorCurrentBack, 3F))
            using (SolidBrush solidBrush = new SolidBrush(m_colorCurrentBack))
            {
                g.FillEllipse(solidBrush, m_rectCurrent);
                g.DrawEllipse(pen, m_rectCurrent);
                g.DrawLine(pen, xArrow, yArrow, xArrowEnd, yArrowEnd);
            }

            using (SolidBrush brush = new SolidBrush(m_colorCurrentText))
            using (Font font = new Font("Arial", m_nCurrentFontSize, FontStyle.Bold))
            using (StringFormat strOut = new StringFormat())
            {
                strOut.LineAlignment = StringAlignment.Center;
                strOut.Alignment = StringAlignment.Center;
                g.DrawString(m_sCurrentText, font, brush, m_rectCurrent, strOut);
            }

            if (m_animatorChild != null)
            {
                m_animatorChild.Paint(g);
            }
		}

		#region IDisposable Members

		public void  Dispose()
		{
			// Stopping and disposing the timer ends the ticks into Animate; the child chain is
			// then disposed recursively.
			m_timerAnimation.StopTimer(1, true);
			if (m_animatorChild != null)
			{
				m_animatorChild.Dispose();
			}
		}

		#endregion
	}
}
