using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.UI
{
  /// <summary>
  /// The panel that displayes gauge in the about dialog
  /// </summary>
	internal class AboutPanel : Panel
	{
    const float c_gapInPercent = 0.05f;

		AboutAnimation m_animation;
    MemoryStream m_bitmapStream;
    Font m_font;
    BaseGauge m_gauge;

		public AboutPanel(BaseGauge gauge)
		{
			SetStyle(ControlStyles.UserPaint | ControlStyles.StandardClick | ControlStyles.StandardDoubleClick | ControlStyles.AllPaintingInWmPaint, true);
			SetStyle(ControlStyles.OptimizedDoubleBuffer, true);

      m_animation = new AboutAnimation(this, 2);
      m_font = new Font(gauge.Font.FontFamily, 10);
      m_gauge = gauge;
    }


    protected override void OnSizeChanged(EventArgs e)
    {
      InitializeMetafile(m_gauge);
    }

    private int Gap
    {
      get
      {
        Size clientSize = ClientSize;
        return (int)(Math.Min(clientSize.Width, ClientSize.Height) * c_gapInPercent);
      }
    }

    private void InitializeMetafile(BaseGauge gauge)
    {
      if (m_bitmapStream != null)
      {
        m_bitmapStream.Close();
      }

      m_bitmapStream = new MemoryStream();
      gauge.Export(ImageFormat.Bmp, m_bitmapStream, 
        new Size(ClientSize.Width - 2 * Gap, ClientSize.Height - 2 * Gap));
    }

    protected override void Dispose(bool disposing)
    {
      m_bitmapStream.Close();
      m_animation.Dispose();
      m_font.Dispose();
    }

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
      m_bitmapStream.Position = 0;
      using (Bitmap bitmap = new Bitmap(m_bitmapStream))
      {
        e.Graphics.DrawImage(bitmap, Gap, Gap, bitmap.Width, bitmap.Height);
      }

      m_animation.Paint(e.Graphics);

      StringBuilder builder = new StringBuilder();
			builder.Append(AssemblyInformationProvider.Current.Copyright);
			builder.Append(Environment.NewLine);
			builder.AppendFormat("File Version: {0}", AssemblyInformationProvider.Current.FileVersion);
			builder.Append(Environment.NewLine);
			builder.AppendFormat("Assembly Version: {0}", AssemblyInformationProvider.Current.AssemblyVersion);
			builder.Append(Environment.NewLine);
			builder.AppendFormat(".Net Framework: {0}", Environment.Version);
			builder.Append(" - ");
#if DEBUG
			builder.Append("DEBUG");
#else
			builder.Append("Release");
#endif
			
			using (StringFormat format = new StringFormat())
			{
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Far;
				e.Graphics.DrawString(builder.ToString(), m_font, Brushes.Black, ClientRectangle, format);
			}
		}
	}
}
