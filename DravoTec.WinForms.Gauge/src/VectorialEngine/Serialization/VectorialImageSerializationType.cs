/*
 * Chooses XML or binary serialization; no member has the value 0.
 */
using System.Reflection;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Serialization {
    [Obfuscation(Exclude = true)]
    public enum VectorialImageSerializationType {
        Xml = 1,
        Binary = 2,
    }
}
