/*
 * Base type for hit-test zones in the tree. Each zone owns the GraphicsPath it was built with and
 * holds a target that is set later through SetTarget rather than in the constructor. Subclasses
 * supply Clone.
 */
namespace DravoTec.WinForms.Gauge.Tree {
    using System;
    using System.Drawing.Drawing2D;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Primitives;
    using DravoTec.WinForms.Gauge.VectorialEngine;
    using DravoTec.WinForms.Gauge.HitDetection;
    using DravoTec.WinForms.Gauge.Designer.Services;

    /// <summary>Represents a tree hit test zone</summary>
    /// <preliminary/>
    internal abstract class SubHitTest : IHitTestTargetBoundable, ICloneable, IDisposable {
        private GraphicsPath m_path;
        private IHitTestTarget m_target;

        public SubHitTest(GraphicsPath path) {
            m_path = path;
        }

        #region ICloneable Members

        public abstract object Clone();

        #endregion

        #region IDisposable Members

        public void Dispose() {
            // Only the path is disposed and the target is left alone; Path must not be used after
            // this call.
            m_path.Dispose();
        }

        #endregion

        public GraphicsPath Path {
            get { return m_path; }
        }

        public IHitTestTarget Target {
            get { return m_target; }
        }

        #region IHitTestTargetBoundable Members

        /// <summary>
        /// Can be called again to rebind the zone, and a clone starts without a target until it is
        /// called.
        /// </summary>
        public void SetTarget(IHitTestTarget target) {
            m_target = target;
        }

        #endregion
    }
}
