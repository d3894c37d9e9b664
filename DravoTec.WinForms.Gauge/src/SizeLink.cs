using DravoTec.WinForms.Gauge;
using SysaVo.WinForms.Internal;
using System;
using System.ComponentModel.Design.Serialization;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge
{
	internal abstract class SizeLink : ISizeLink
	{
		private readonly EldevexLicense m_license;

		protected SizeLink(EldevexLicense license)
		{
			m_license = license;
		}
		
		public Size Size
		{
			get
			{
                Size actualSize = ActualSize;
                // The licence notice takes rows from the bottom; Math.Max keeps the height at zero
                // or above, so a 200×10 area with a 15-pixel notice gives 200×0.
                return new Size(actualSize.Width, Math.Max(0, actualSize.Height - LicensingMessageHeight));
			}
		}

        public int LicensingMessageHeight
        {
            get
            {
                // A null licence never reserves space; the notice shows only when the licence is
                // invalid and a nag is due again.
                if (m_license != null
                    && !m_license.IsValid
                    && m_license.ShouldNagLocalAgain())
                {
                    // Height in pixels kept for the licence notice.
                    return 15;
                }
                return 0;
            }
        }

        public abstract Size ActualSize
        {
            get;
        }
    }

    /// <summary>
    /// This class serves to connect the gauge to its properties, which depend on the gauge's size. 
    /// It provides the option to define the size faster than is the case with a real widget, which may be needed at times.
    /// </summary>
    internal class ConstantSizeLink : SizeLink
	{
		private readonly Size m_size;

        /// <summary>
        /// Fractions are truncated toward zero, so 120.9 × 80.4 becomes 120 × 80.
        /// </summary>
        public ConstantSizeLink(SizeF size, EldevexLicense license)
            : this(new Size((int)size.Width, (int)size.Height), license)
        {}

		public ConstantSizeLink(Size size, EldevexLicense license)
            : base(license)
        {
			m_size = size;
		}

        public override Size ActualSize
		{
			get
			{
				return m_size;
			}
		}
    }

    /// <summary>
    /// WinForms implementation of ISizeLink.
    /// </summary>
    internal class WinFormsSizeLink : SizeLink
    {
    	private readonly Control m_control;

		public WinFormsSizeLink(Control control, EldevexLicense license)
            : base(license)
		{
			m_control = control;
		}

    	protected Control Control
    	{
    		get
    		{
    			return m_control;
    		}
    	}

        public override Size ActualSize
		{
			get
			{
				// Client size excludes the control's borders and scroll bars, so the drawing area
				// tracks what is actually visible.
				return m_control.ClientSize;
			}
		}
	}

    /// <summary>
    /// This class serves to connect a gauge with its visible area. In GDI+ the drawing is done directly on a bitmap.
    /// This class serves as a link between the gauge and such a bitmap.
    /// </summary>
    internal class BitmapRenderingContext : SizeLink, IRenderingContext
	{
		private bool m_handleBackgroundDrawing;
         
        public BitmapRenderingContext(Bitmap bitmap, EldevexLicense license, bool handleBackgroundDrawing) : base(license)
		{
			m_bitmap = bitmap;
			m_handleBackgroundDrawing = handleBackgroundDrawing;
		}

        /// <summary>
        /// A bitmap never changes size, so subscribers are dropped and Resize never fires.
        /// </summary>
        public event EventHandler Resize { add { } remove { } }

        public void Dispose()
		{
		}

        private readonly Bitmap m_bitmap;

        /// <summary>
        /// The size of the wrapped bitmap.
        /// </summary>
        public override Size ActualSize
        {
            get
            {
                return m_bitmap.Size;
            }
        }

        /// <summary>
        /// Always returns true as it's impossible to initialize the rendering system before knowing the bitmap.
        /// </summary>
        public bool IsInitialized
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Always returns false.
        /// </summary>
        public bool IsAliasedEdgeRecommended
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// May return true or false, depending on the wrapping bitmap.
        /// </summary>
        public bool HandleBackgroundDrawing
        {
            get
            {
                return m_handleBackgroundDrawing;
            }
		}

        /// <summary>
        /// Always returns false.
        /// </summary>
        public bool SupportOptimizedInvalidation
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Always throws an exception.
        /// </summary>
        public IGraphicsEx CreateInvalidationGraphics()
        {
            // Drawing straight onto a bitmap has no screen surface to invalidate; callers must
            // check SupportOptimizedInvalidation first.
            throw new NotSupportedException();
        }

        /// <summary>
        /// Performs no operation.
        /// </summary>
        public void Invalidate()
        {
        }

        /// <summary>
        /// Always throws an exception.
        /// </summary>
        public void Invalidate(Rectangle rect)
        {
            throw new NotSupportedException();
        }
    }


    internal class WinFormsRenderingContext : WinFormsSizeLink, IRenderingContext
    {
		public event EventHandler Resize;

		private Control m_control;

		public WinFormsRenderingContext(Control control, EldevexLicense license) : base(control, license)
        {
            m_control = control;
			// Unsubscribed in Dispose so the control does not keep this context alive.
			m_control.SizeChanged += gauge_SizeChanged;
        }

        public void Dispose()
        {
			// Dispose can be called more than once; later calls do nothing once the control
			// reference is cleared.
			if (m_control != null)
			{
				m_control.SizeChanged -= gauge_SizeChanged;
				m_control = null;
			}
        }

		void gauge_SizeChanged(object sender, EventArgs e)
		{
			if (Resize != null)
			{
				Resize(this, e);
			}
		}

		/// <summary>
		/// Walks up Parent links to the topmost control, normally the Form.
		/// </summary>
		private static Control GetRootParentControl(Control control)
		{
			if (control.Parent != null)
			{
				return GetRootParentControl(control.Parent);
			}
			return control;
		}

		public bool IsInitialized
		{
			get
			{
			    return true;
			}
		}

		public bool IsAliasedEdgeRecommended
		{
			get
			{
				Control rootParentControl = GetRootParentControl(Control);
                // When the form uses the gauge's back colour as its transparency key, smoothed
                // edges would blend with that key colour and leave halos, so aliased edges are
                // recommended.
                return rootParentControl != null && rootParentControl is Form && ((Form)rootParentControl).TransparencyKey == Control.BackColor;
			}
		}

		public bool HandleBackgroundDrawing
		{
			get
			{
			    return true;
			}
		}

		public bool SupportOptimizedInvalidation
		{
			get
			{
			    return true;
			}
		}

		public IGraphicsEx CreateInvalidationGraphics()
		{
			Graphics g = Control.CreateGraphics();
			IGraphicsEx graphicsEx = new GraphicsEx(g);
			return graphicsEx;
		}

		public void Invalidate()
		{
			Control.Invalidate();
		}

		public void Invalidate(Rectangle rect)
		{
			// A global setting can force whole-control repaints instead of repainting just the
			// rectangle.
			if (AssemblySettings.Current.DisableRegionInvalidation)
			{
				Control.Invalidate();
			}
			else
			{
				Control.Invalidate(rect);
			}
		}
	}

}
