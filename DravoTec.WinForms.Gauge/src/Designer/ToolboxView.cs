using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.Reflection;
using System.Runtime.Serialization;

namespace DravoTec.WinForms.Gauge.Designer
{
    /// <summary>
    /// Provides specific functionality for the Toolbox Items
    /// </summary>
    /// <remarks>
    /// <para>
    /// Developing custom items for the Visual Studio Toolbox may require 
    /// subclassing the <see cref="ToolboxItem"/>  class.  The ToolboxItem class itself
    /// will capable to load [almost] any type of .NET component and work as expected.
    /// In terms of operation, it really depends on the functionality
    /// of each implementation.
    /// </para>
    /// </remarks>
    [Serializable]
    internal class BaseGaugeToolboxItem : ToolboxItem
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the BaseGaugeToolboxItem class.
        /// </summary>
        /// <param name="type"></param>
        public BaseGaugeToolboxItem(Type type)
            : base(type)
        { }

        /// <summary>
        /// Initializes a new instance of the BaseGaugeToolboxItem class.
        /// </summary>
        public BaseGaugeToolboxItem() { }

        /// <summary>
        /// Required for the Serializable attribute. It restores the item's state through
        /// ToolboxItem.Deserialize.
        /// </summary>
        BaseGaugeToolboxItem(
            SerializationInfo info, StreamingContext context)
        {
            this.Deserialize(info, context);
        }
        #endregion

        #region CreateComponentsCore

        /// <summary>
        /// Creates a set of components based on the currentl selected 
        /// item and a specified designer host.
        /// </summary>
        /// <returns>
        /// An array of type IComponent that represents the newly created components.
        /// </returns>
        protected override IComponent[] CreateComponentsCore(IDesignerHost host)
        {
            // With no host there is nothing to add references to, so the base behaviour is used.
            if (host == null)
                return base.CreateComponentsCore(null);

            // event
            OnComponentsCreating(new ToolboxComponentsCreatingEventArgs(host));

            // we have to "trick" VS.NET to believe we have all the references
            // we need in scope to properly manage the typedescriptors.
            ITypeResolutionService typeResSvc =
                (ITypeResolutionService)host.GetService(
                typeof(ITypeResolutionService));
            if (typeResSvc != null)
            {
                try
                {
                    AssemblyName asmbName = new AssemblyName();
                    asmbName.Name = "DravoTec.WinForms.Base";
                    // Referencing by simple name only. The type resolution service locates the
                    // assembly.
                    typeResSvc.ReferenceAssembly(asmbName);

                    asmbName = new AssemblyName();
                    asmbName.Name = "SysaVo.WinForms.Gauge";
                    typeResSvc.ReferenceAssembly(asmbName);
                }
                catch (Exception) // an exception can be raised here due to two toolbox items called concurrently.
                { }
            }
            // Components are created only after the references are added, so their type
            // descriptors can resolve.
            return base.CreateComponentsCore(host);
        }
        #endregion

    }

    /// <summary>
    /// Provides the Toolbox Bitmap attribute by default if the type is a gauge.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    internal class GaugeToolboxBitmapAttribute : ToolboxBitmapAttribute
    {
        /// <summary>
        /// Writes the base attribute's private image fields by reflection. If a field name is not
        /// found, it is silently left unset.
        /// </summary>
        private void SetImage(Image image, string fieldName)
        {
            Type type = typeof(ToolboxBitmapAttribute);
            FieldInfo fieldInfo = type.GetField(fieldName, BindingFlags.NonPublic | BindingFlags.Instance);
            if (fieldInfo != null)
                fieldInfo.SetValue(this, image);
        }

        public GaugeToolboxBitmapAttribute(Type type)
            : base(type)
        {
            Image image = ToolboxProvider.Current[type];
            if (image == null)
                return;
            // Works on a copy, so the shared image held by ToolboxProvider is not altered.
            image = (Image)image.Clone();
            Bitmap bitmap = new Bitmap(image);
            if (ShareUtils.IsInnerGaugeType(type)) // if the .NET object is a widget or a container, set its main part to be masked by Magenta color.
                bitmap.MakeTransparent(ToolboxProvider.TransparentColor);
            if (bitmap != null)
            {
                // The same bitmap is used for both the small and the large toolbox image.
                SetImage(bitmap, "smallImage");
                SetImage(bitmap, "largeImage");
            }
        }
    }

}
