/*
 * Manages data bindings of gauge properties through the gauge's platform binding adapter.
 * Overloads taking an element and a property name first resolve them to a
 * BindablePropertyDescriptor by building a direct reference and matching it against the bindable
 * property list. Overloads taking a descriptor then locate the existing binding by comparing each
 * binding's PropertyName with the descriptor's composed Name. Adding always removes the first
 * binding found for that property before adding the new one, and removing is an add with neither a
 * data source nor an expression.
 */
using System;
using System.Collections;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Summary description for BindingManager.
	/// </summary>
	internal class BindingManager
	{
		public BindingManager(BaseGauge gauge)
		{
			m_gauge = gauge;
		}

        private IBindablePropertyProvider BindablePropertyProvider
        {
            get { return m_gauge.BindingAdapter.BindablePropertyProvider; }
        }

        private IPlatformBindingAdapter BindingAdapter
        {
            get { return m_gauge.BindingAdapter; }
        }

        #region Public methods
		
		public bool HasDataBindings
		{
			get
			{
				// True when the adapter reports at least one binding for any property.
				return !(BindingAdapter.GetAllBindings().Length == 0);
			}
		}

        /// <summary>
        /// Matching uses the composed descriptor Name, whose prefixes come from its reference, e.g.
        /// gauge index 0 and scale index 1 give "InnerGauge.0.Scale.1.Value". Returns the first
        /// match, or null for a null property or no match.
        /// </summary>
        private IPlatformBinding FindBinding(BindablePropertyDescriptor property)
        {
            IPlatformBinding result = null;
            if (property != null)
            {
                foreach (IPlatformBinding b in BindingAdapter.GetAllBindings())
                {
                    if (b.PropertyName == property.Name)
                    {
                        result = b;
                        break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Candidates are matched by ResolvedReference.IsEquivalent rather than by name, and root
        /// gauge properties are included in the search; null is returned when nothing matches.
        /// </summary>
        private BindablePropertyDescriptor FindBindableProperty(IElement element, string propertyName)
		{
			Internal.ResolvedReference reference = new Internal.ResolvedReference(new Internal.DirectDelayedReference(propertyName, element), m_gauge);
			PropertyDescriptorCollection properties = GetDataBindableProperties(BindablePropertyOption.IncludeRootBindableProperties);
			foreach (BindablePropertyDescriptor p in properties)
			{
				if (p.ResolvedReference.IsEquivalent(reference))
					return p;
			}
            return null;
		}

		public void AddDataBindingExpression(IElement element, string propertyName, string expression)
		{
			AddDataBindingExpression(FindBindableProperty(element, propertyName), expression);
		}

		public void AddDataBindingExpression (BindablePropertyDescriptor property, string expression)
		{
			AddDataBinding(property, null, null, expression);
		}

		public void AddDataBinding(IElement element, string propertyName, object dataSource, string dataMember)
		{
			AddDataBinding(FindBindableProperty(element, propertyName), dataSource, dataMember);
		}

		public void AddDataBinding(BindablePropertyDescriptor property, object dataSource, string dataMember)
		{
			AddDataBinding(property, dataSource, dataMember, null);
		}

		/// <summary>
		/// Removing first makes each call replace the first found binding instead of stacking a
		/// second one. A data source binding is chosen when dataMember is non-empty and dataSource
		/// is non-null; otherwise a non-empty expression is used; with neither, the call only
		/// removes.
		/// </summary>
		private void AddDataBinding(BindablePropertyDescriptor property, object dataSource, string dataMember, string expression)
		{
            IPlatformBinding binding = FindBinding(property);
            if (binding != null)
                BindingAdapter.RemoveBinding(binding);
			if (dataMember != string.Empty && dataMember != null && dataSource != null)
                BindingAdapter.AddBinding(property, dataSource, dataMember);
			else if (expression != string.Empty && expression != null)
                BindingAdapter.AddBindingExpression(property, expression);
		}

		public void RemoveDataBinding(IElement element, string propertyName)
		{
			RemoveDataBinding(FindBindableProperty(element, propertyName));
		}

		/// <summary>
		/// With null source and member, and a null expression from the forwarding overload, the
		/// private AddDataBinding only removes.
		/// </summary>
		public void RemoveDataBinding(BindablePropertyDescriptor property)
		{
			AddDataBinding(property, null, null);
		}

		public BindingState GetDataBinding(IElement element, string propertyName)
		{
			return GetDataBinding(FindBindableProperty(element, propertyName));
		}

		/// <summary>
		/// Null means the property has no binding.
		/// </summary>
		public BindingState GetDataBinding(BindablePropertyDescriptor property)
		{
			IPlatformBinding binding = FindBinding(property);
			if (binding == null)
				return null;
			return binding.State;
		}

		public bool HasDataBinding(IElement element, string propertyName)
		{
			return HasDataBinding(FindBindableProperty(element, propertyName));
		}


		public bool HasDataBinding(BindablePropertyDescriptor property)
		{
			IPlatformBinding binding = FindBinding(property);
			return (binding != null);
		}

		/// <summary>
		/// The provider's properties come first; with IncludeRootBindableProperties, each
		/// runtime-bindable property of the gauge's own type is added as a Gauge-type reference
		/// with every index NullIndex, so its Name has no prefix, e.g. just "Value". Duplicates are
		/// removed afterwards.
		/// </summary>
		public PropertyDescriptorCollection GetDataBindableProperties(BindablePropertyOption option)
		{
			ArrayList properties = new ArrayList();
			properties.AddRange(BindablePropertyProvider.GetBindableProperties());
			if (option == BindablePropertyOption.IncludeRootBindableProperties)
			{
				foreach (PropertyDescriptor pd in RunTimeBindablePropertyProvider.GetBindableProperties(m_gauge.GetType()))
				{
					Internal.DirectDelayedReference directReference = new Internal.DirectDelayedReference(Internal.DelayedReferenceType.Gauge, pd.Name, Internal.BaseDelayedReference.NullIndex, Internal.BaseDelayedReference.NullIndex, Internal.BaseDelayedReference.NullIndex);
					properties.Add(new BindablePropertyDescriptor(directReference, m_gauge));
				}
			}
			PropertyDescriptorCollection collection = new PropertyDescriptorCollection((PropertyDescriptor[])properties.ToArray(typeof(PropertyDescriptor)));
			collection = ShareUtils.RemoveDuplicateProperties(collection);
			return collection;
		}

		/// <summary>
		/// Uses BindablePropertyOption.None, so the gauge's own properties come only from
		/// TypeDescriptor with custom type descriptors bypassed; no duplicate removal is done here.
		/// </summary>
		public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
		{
			ArrayList prop = new ArrayList();
			prop.AddRange(GetDataBindableProperties(BindablePropertyOption.None));
			prop.AddRange(TypeDescriptor.GetProperties(m_gauge, attributes, true));
			PropertyDescriptorCollection properties = new PropertyDescriptorCollection((PropertyDescriptor[])prop.ToArray(typeof(PropertyDescriptor)));
			return properties;
		}
		
		#endregion

		readonly BaseGauge m_gauge;
	}
}
