/*
 * Adapts an ordinary Windows Forms control to serve as a category's client. Subclasses supply how
 * the control is created, its minimum size, and whether deactivation should destroy it or only
 * hide it. Activation creates the control lazily and shows it; deactivation hides or disposes it.
 * Bounds and font pass through to the control while it exists. Painting, painter, flags, size
 * updates and enumeration are empty or neutral.
 */
namespace DravoTec.WinForms.CategBar
{
	using System;
	using System.Drawing;
    using System.Windows.Forms;
    using DravoTec.WinForms.CategBar.Internal;
    using SysaVo.WinForms.Internal;
    
    public abstract class CategoryControl : DravoTec.WinForms.CategBar.Internal.ICategory
	{
		/// <summary>
		/// Null until first activation and again after a destroying deactivation.
		/// </summary>
		private System.Windows.Forms.Control m_control;
        private Category m_category;

		// overridables
		protected abstract Control CreateControl( Control parent);
		/// <summary>
		/// Called with the deactivation state; returning true disposes the control, so the next
		/// activation creates a fresh one.
		/// </summary>
		protected abstract bool ShouldDestroyControl( CategoryStates state);
		protected abstract Size GetMinSize( IGraphicsEx gx);
        
        // ICategory Members
        void ICategory.Activate(Internal.ICategoryBar bar, CategoryStates state, bool bDesign)
        {
                // The bar's control must be a Control or this cast throws.
                Control parent = (Control) bar.Control;
                if ((state & CategoryStates.Active) != 0)
                {
                    // Back color is set from the bar's inside color only when the control is
                    // created. A later activation that only re-attaches or shows the control does
                    // not set it again.
                    if (m_control == null)
                    {
                        m_control = CreateControl( parent);
                        m_control.BackColor = bar.Colors.Inside;
                    }
                    else if (m_control.Parent == null && parent != null)
                        parent.Controls.Add( m_control);
                    m_control.Visible = true;
                }
                else
                {
                    // Deactivation before any activation is a no-op.
                    if (m_control == null)
                        return;
                    if (ShouldDestroyControl( state))
                    {
                        m_control.Dispose();
                        m_control = null;
                    }
                    else
                        m_control.Visible = false;
                }
            
        }
        
        Size ICategory.CalcMinSize( IGraphicsEx gx)
        {
            return GetMinSize( gx);
        }
        
        void ICategory.Paint(IGraphicsEx gx, Rectangle rcClip, ColorButton clr)
        {
            // do nothing
        }
        ICategoryBarPainter ICategory.Painter
        {
            get
            {
                return null;
            }
            set
            {
                // do nothing
            }
        }
        Rectangle ICategory.Bounds
        {
            get
            {
                // Without a control, the bounds read as empty and setting them has no effect.
                if (m_control != null)
                    return m_control.Bounds;
                else
                    return Rectangle.Empty;
            }
            set
            {
                if (m_control != null)
                    m_control.Bounds = value;
            }
        }
        Font ICategory.Font
        {
            get
            {
                if (m_control != null)
                    return m_control.Font;
                else
                    return null;
            }
        }
        DravoTec.WinForms.CategBar.Internal.CategoryFlags ICategory.Flags
        {
            get
            {
                    return CategoryFlags.Empty;
            }
        }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return null;
        }
        Category ICategory.Category
        {
            get
            {
                return m_category;
            }
            set
            {
                m_category = value;
            }
        }
        void ICategory.UpdateSize()
        {
        }
    }
}
