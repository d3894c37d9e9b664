/*
 * Hit-test zone for an indicator. It pairs a GraphicsPath with an IndicatorSubHitTests value that
 * says which part of the indicator the path covers, and it reads the base target back as an
 * Indicator.
 */
namespace DravoTec.WinForms.Gauge {
    using System.Drawing.Drawing2D;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Primitives;
    using DravoTec.WinForms.Gauge.VectorialEngine;
    using DravoTec.WinForms.Gauge.HitDetection;
    using DravoTec.WinForms.Gauge.Tree;
    using DravoTec.WinForms.Gauge.Designer.Services;


    /// <summary>Represents a hit test zone</summary>
    /// <preliminary/>
    internal class IndicatorSubHitZone : SubHitTest {
        private IndicatorSubHitTests m_hitZoneType;

        public IndicatorSubHitZone(IndicatorSubHitTests hitZoneType, GraphicsPath path) : base(path) {
            m_hitZoneType = hitZoneType;
        }

        public IndicatorSubHitTests ZoneHitType {
            get { return m_hitZoneType; }
        }

        public Indicator Indicator {
            // Casts the target given through SetTarget, so a target of another type makes this
            // throw.
            get { return (Indicator)Target; }
        }

        public override object Clone() {
            // The clone gets its own copy of the path and no target, so SetTarget has to be called
            // again on the copy.
            return new IndicatorSubHitZone(ZoneHitType, (GraphicsPath)Path.Clone());
        }
    }
}
