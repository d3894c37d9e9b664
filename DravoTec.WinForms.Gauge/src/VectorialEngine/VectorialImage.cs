#if CF
using System.Windows.Forms;
#else
using System.Drawing;
#endif

using System;
using System.Reflection;
using System.Diagnostics;
using SysaVo.WinForms.Internal;
using System.Diagnostics.CodeAnalysis;
using DravoTec.WinForms.Gauge.VectorialEngine;
using DravoTec.WinForms.Gauge.VectorialEngine.Readers;
using System.Drawing.Drawing2D;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
    [Obfuscation(Exclude=false)]
    internal class VectorialImage : IDisposable
    {
        public VectorialImage(VectorialShapeCollection shapes, VectorialBrushCollection brushes, System.Drawing.RectangleF boundingBox)
        {
            m_shapes = shapes;
            m_brushes = brushes;
            m_boundingBox = boundingBox;
        }

        public void Dispose()
        {
            m_shapes.Dispose();

        }

        public object Tag
        {
            [DebuggerStepThrough]
            get { return m_tag; }
            set { m_tag = value; }
        }

        public void Draw(IGraphicsEx g, MaskCollection masks)
        {
            using (ShapeGdiCache cache = new ShapeGdiCache())
                using (MaskGdiCache maskCache = new MaskGdiCache())
                    Draw(g, cache, maskCache, masks);
        }

        public void Draw(IGraphicsEx g, ShapeGdiCache mainCache, MaskGdiCache maskCache, MaskCollection masks)
        {
            foreach(VectorialShape shape in m_shapes)
                if(shape.Visible)
                    shape.Draw(g, mainCache, maskCache, masks, this);
        }

        public MaskCollection CreateDefaultMasks()
        {
            return new MaskCollection(this);
        }

        public VectorialShapeCollection Shapes
        {
            [DebuggerStepThrough]
            get { return m_shapes; }
        }

		public VectorialBrushCollection Brushes
		{
            [DebuggerStepThrough]
			get {return m_brushes;}
		}

        public System.Drawing.SizeF Size
        {
            [DebuggerStepThrough]
            get { return m_boundingBox.Size; }
        }

        public System.Drawing.PointF Location
        {
            get { return m_boundingBox.Location; }
        }

        public VectorialBrush FindBrush(string brushName)
        {
            VectorialBrush brush = m_brushes[brushName];

            if (brush == null)
                throw new ArgumentException("The brush was not found. BrushName: " + brushName);

            return brush;
        }

        private VectorialShapeCollection m_shapes;
		private VectorialBrushCollection m_brushes;
        private System.Drawing.RectangleF m_boundingBox;
        private object m_tag;
    }
}
