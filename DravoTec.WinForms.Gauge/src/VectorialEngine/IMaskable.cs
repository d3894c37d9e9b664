/*
 * Lets a shape change its visibility per mask type through two setter variants.
 */
namespace DravoTec.WinForms.Gauge.VectorialEngine {
    internal interface IMaskable {
        void SetXOrVisibility(MaskTypes maskType, bool visibility);
        void SetExactVisibility(MaskTypes maskType, bool visibility);
    }
}
