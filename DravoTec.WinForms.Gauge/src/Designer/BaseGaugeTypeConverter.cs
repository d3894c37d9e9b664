/*
 * Filters the property grid list for a gauge control so that only gauge-relevant entries remain. A
 * fixed set of names is always dropped, and gauges that the core service reports as children of an
 * inner gauge lose a second set. Each remaining property is kept for one of three reasons: a name
 * or category exemption, coming from a ControlDesigner, or being declared on a type the service
 * accepts as a gauge base type. Without an IBaseGaugeCoreService, every browsable property outside
 * the fixed set is kept.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class BaseGaugeTypeConverter : ExpandableElementTypeConverter
	{
		#region Methods

		public override bool GetPropertiesSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
		{
			PropertyDescriptorCollection properties = base.GetProperties(context, value, attributes);

			// The service is looked up through the gauge being edited (value), not through the
			// grid context.
			ProviderProxy proxy = new ProviderProxy(value);

			IBaseGaugeCoreService baseGauge = (IBaseGaugeCoreService)proxy.GetService(typeof(IBaseGaugeCoreService));
			
			StringCollection removeProperties = new StringCollection();

			removeProperties.AddRange(new string[] {  "AutoScroll",
														 "AutoScrollMargin",
														 "AutoScrollMinSize",
														 "Margin",
														 "Padding" });

			StringCollection removeCategories = new StringCollection();

			removeCategories.AddRange(new string[] {  "Layout",
														 "Accessibility",
														 "Data",
														 "Design" });

            // These names are dropped only when the gauge is a child of an inner gauge.
            StringCollection removeGaugeProperties = new StringCollection();

            removeGaugeProperties.AddRange(new string[] {  "Antialiasing",
                                                           "BackColor",
                                                           "ToolTip",
                                                           "Shadow",
                                                           "InnerGauges" });

            StringCollection removeInnerGaugeProperties = new StringCollection();

            removeInnerGaugeProperties.AddRange(new string[] {   "BackColor",
                                                           "BackgroundImage",
                                                           "BackgroundImageLayout",
                                                           "TabIndex",
                                                           "TabStop",
                                                           "Visible" });


            bool isChildOfInnerGauge = false;
            if ( baseGauge != null )
                isChildOfInnerGauge = baseGauge.IsChildOfInnerGauge(value);
            
			ArrayList propertyList = new ArrayList();

			// remove properties which are not applicable
			foreach ( PropertyDescriptor descriptor in properties )
			{
				if ( ( descriptor.IsBrowsable ) && ( !removeProperties.Contains(descriptor.DisplayName) ) && !(isChildOfInnerGauge && removeGaugeProperties.Contains(descriptor.DisplayName))  )
				{
                    // For a gauge that is not an inner-gauge child, names in
                    // removeInnerGaugeProperties and properties in the removeCategories categories
                    // are kept outright and skip the declaring-type test; for an inner-gauge child
                    // they go through that test.
                    if ( !isChildOfInnerGauge && removeInnerGaugeProperties.Contains(descriptor.DisplayName) )
                        propertyList.Add(descriptor);
                    else
                    if ( !isChildOfInnerGauge && removeCategories.Contains(descriptor.Category) )
                        propertyList.Add(descriptor);
                    else
                    {
                        string moduleName = "System.Windows.Forms.Design.ControlDesigner, System.Design";
                        // Properties whose component type derives from the Windows Forms
                        // ControlDesigner are supplied by the designer and are kept as they are.
                        if ( descriptor.ComponentType.IsSubclassOf(Type.GetType(moduleName)) )
                            propertyList.Add( descriptor );
                        else
                        {
                            PropertyInfo info = null;

                            try
                            {
                                // DisplayName is looked up as a public property on the gauge's
                                // runtime type; when several properties share that name, info
                                // stays null and the property is kept.
                                info = value.GetType().GetProperty(descriptor.DisplayName);
                            }
                            catch ( AmbiguousMatchException )
                            {
                                info = null;
                            }
                            
                            // Otherwise a property survives only if the service says its declaring
                            // type is a gauge base type, which drops members inherited from any
                            // type it rejects.
                            if ( ( info == null ) || ( baseGauge == null ) || ( baseGauge.IsTypeBaseGauge(info.DeclaringType) ) )
					            propertyList.Add( descriptor );
                        }
                    }
				}
			}

			return new PropertyDescriptorCollection( (PropertyDescriptor[])propertyList.ToArray(typeof(PropertyDescriptor)) );
		}

		#endregion
	}
}
