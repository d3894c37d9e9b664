/*
 * Designer enumerations: whether a type converter offers an auto-calculated value, and the
 * property category groupings.
 */
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Designer
{
    internal enum AutoTypeConverterOption
    {
        HasAutoCalculatedValue,
        HasNoAutoCalculatedValue
    }

    [Obfuscation(Exclude = true)]
    internal enum EldevexCategoryType
    {
        Layout,
        Appearance,
        Behavior,
        InnerGauge,
        Data,
        Tickmarks
    }
}
