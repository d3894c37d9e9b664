/*
 * Creates the component for a designer toolbox drop. It first makes the host's type resolution
 * service reference the assembly holding the command type and the gauge assembly, then builds the
 * type named by TypeName from the gauge assembly and adds it to the host's container. Any failure
 * while referencing is ignored, so creation still goes ahead.
 */
using System;

namespace DravoTec.WinForms.Gauge
{
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing.Design;
    using System.Reflection;
    using System.Runtime.Serialization;
    using System.Security.Permissions;

    [Serializable]
    [Obfuscation(Exclude = true)]
    public class GaugeWinToolboxItem : ToolboxItem
    {
        public GaugeWinToolboxItem(System.Type tooltype)
            : base(tooltype)
        {
        }

        protected GaugeWinToolboxItem(SerializationInfo info, StreamingContext context)
        {
            // Restores the toolbox item's own state from the serialization data.
            Deserialize(info, context);
        }

        protected override IComponent[] CreateComponentsCore(IDesignerHost host)
        {
            // References the gauge assemblies in the designer host
            Assembly theAssembly = typeof(BaseGauge).Assembly;
            ITypeResolutionService trs = null;
            Assembly testAssembly;
            try
            {
                // If the service is missing, trs stays null and the next call throws, which the
                // empty catch absorbs.
                trs = host.GetService(typeof(ITypeResolutionService)) as ITypeResolutionService;
                testAssembly = typeof(SysaVo.WinForms.Command).Assembly;
                trs.ReferenceAssembly(testAssembly.GetName());
                trs.ReferenceAssembly(theAssembly.GetName());
            }
            catch
            {
                // do nothing, just move on with creating the component.
            }

            // TypeName is resolved only against the gauge assembly, and the instance needs a
            // parameterless constructor.
            Type newType = theAssembly.GetType(TypeName);
            IComponent newComponent = (IComponent)Activator.CreateInstance(newType);
            host.Container.Add(newComponent);
            return new IComponent[] { newComponent };
        }
    }
}
