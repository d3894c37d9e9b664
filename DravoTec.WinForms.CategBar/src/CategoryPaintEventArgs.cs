/*
 * Carries the data of a paint request for part of a category bar: the extended graphics object,
 * the area to paint, the object being painted and the kind of painting. Only code in this assembly
 * creates it, and every value is read-only afterward.
 */
using DravoTec.WinForms.CategBar;
using System;
using System.Drawing;

namespace DravoTec.WinForms.CategBar
{
    public sealed class CategoryPaintEventArgs : EventArgs
    {
        private SysaVo.WinForms.Internal.IGraphicsEx m_gx;
        private global::System.Drawing.Rectangle m_rc;
        private Internal.ICategoryObject m_obj;
        private Internal.CategoryPaint m_type;
        
        internal CategoryPaintEventArgs( SysaVo.WinForms.Internal.IGraphicsEx gx,
                                         ref global::System.Drawing.Rectangle rc,
                                         Internal.ICategoryObject obj, Internal.CategoryPaint type)
        {
            m_gx  = gx;
            // The rectangle is taken by reference but copied into the field. Later changes by the
            // caller are not seen here, and nothing written back reaches the caller.
            m_rc  = rc;
            m_obj = obj;
            m_type = type;
        }
        public SysaVo.WinForms.Internal.IGraphicsEx GraphicsExt
        {
            get
            {
                return m_gx;
            }
        }
        public global::System.Drawing.Rectangle Rectangle
        {
            get
            {
                return m_rc;
            }
        }
        public Internal.ICategoryObject CategoryObject
        {
            get
            {
                return m_obj;
            }
        }
        public Internal.CategoryPaint CategoryPaint
        {
            get
            {
                return m_type;
            }
        }
    }
}
