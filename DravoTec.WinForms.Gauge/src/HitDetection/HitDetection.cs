/*
 * Hit-testing contracts: border zones, targets that carry a tooltip and can reach the gauge
 * service provider, and wrappers that expose their target.
 */
using System.ComponentModel;
using SysaVo.WinForms;

namespace DravoTec.WinForms.Gauge.HitDetection
{
    public enum BorderZone
    {
        InsideBorder,
        OutsideBorder,
        Glare
    }

    [EldevexDocumentation(true)]
    public interface IHitTestTarget : Primitives.IElement, Designer.Services.IGaugeServiceProviderContainer
    {
        string ToolTip { get; set; }
        string DisplayedToolTip { get; }
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    public interface IHitTestTargetBoundable
    {
        IHitTestTarget Target { get; }
    }
}
