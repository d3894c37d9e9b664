using System;
using System.Collections;
using System.ComponentModel;
using System.Text;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Designer;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Summary description for BindablePropertyDescriptor.
	/// </summary>
	internal sealed class BindablePropertyDescriptor : PropertyDescriptor
	{
		const char c_propertySeparator = '.';

        /// <summary>
        /// The designer editor is named by assembly-qualified string so this assembly needs no
        /// reference to the designer assembly at compile time.
        /// </summary>
        private static EditorAttribute s_bindingEditorAttribute = new EditorAttribute("DravoTec.Designer.Gauge.DataBoundPropertyEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor));
        private static TypeConverterAttribute s_bindingTypeConverterAttribute = new TypeConverterAttribute(typeof(BindableObjectTypeConverter));
        private readonly Internal.BaseDelayedReference	m_reference;
		private readonly BaseGauge					m_gauge;
		private Internal.ResolvedReference m_resolvedReference;

        /// <summary>
        /// Attributes are fixed at construction from the reference, so the description text
        /// reflects the property type and name at that moment only.
        /// </summary>
        public BindablePropertyDescriptor(Internal.BaseDelayedReference reference, BaseGauge gauge):
            base(reference.GetPropertyName(), new System.Attribute[] { 
			   BindableAttribute.Yes,
               BrowsableAttribute.No,
               DesignerSerializationVisibilityAttribute.Hidden,
               s_bindingEditorAttribute,
			   s_bindingTypeConverterAttribute, 
			   new EldevexDescriptionAttribute(string.Format("{0}.{1}", reference.GetPropertyType(), reference.GetPropertyName())) })
		{
			m_reference = reference;
			m_gauge = gauge;
		}



        /// <summary>
        /// True for a MainDelayedReference without resolving; otherwise resolves the reference, if
        /// possible, and asks the resolved element whether it is its gauge's main scale or
        /// indicator.
        /// </summary>
        private bool IsMain
        {
			get 
			{
				if (m_reference is Internal.MainDelayedReference)
					return true;

				if (m_resolvedReference != null
					|| Internal.ResolvedReference.TryToResolve(DelayedReference, m_gauge))
				{
					if (ResolvedReference.Reference is IMainObject)
						return (ResolvedReference.Reference as IMainObject).Main;
				}
				
				return false;
			}
		}

		private PropertyDescriptor InnerProperty
		{
			get
			{ 
				return ResolvedReference.Property;
			}
		}

		private IElement InnerElement
		{
			get
			{
				return ResolvedReference.Reference;
			}
		}

		public Internal.BaseDelayedReference DelayedReference
		{
			get 
			{ 
				return m_reference;
			}

		}

		public Internal.ResolvedReference ResolvedReference
		{
			get 
			{ 
				if (m_resolvedReference == null)
					m_resolvedReference = new Internal.ResolvedReference(m_reference, m_gauge);
				return m_resolvedReference;
			}
		}

		public override string ToString()
		{
			return string.Format("{0}: {1}", GetType().Name, Name);
		}

        #region PropertyDescriptor overriding members

        /// <summary>
		/// Resets the value for this property of the component to the default value.
		/// </summary>
		public override bool CanResetValue( object component )
		{
			return InnerProperty.CanResetValue(InnerElement);
		}

		/// <summary>
		/// Builds the path segments that precede the property name. For a root gauge property the
		/// path is empty, so Name is just the property name.
		/// </summary>
		private System.Collections.ICollection GetPrefixes()
		{
			if (m_reference.GaugeIndex == Internal.BaseDelayedReference.NullIndex && m_reference.GetReferenceType() == Internal.DelayedReferenceType.Gauge)
				return new string[]{};

			ArrayList prefixes = new ArrayList();
			// Inner gauges are addressed by position, e.g. GaugeIndex 2 gives "InnerGauge.2." in
			// front of the rest.
			if (m_reference.GaugeIndex != Internal.BaseDelayedReference.NullIndex)
			{
				prefixes.Add("InnerGauge");
				prefixes.Add(m_reference.GaugeIndex);
			}
			// A main scale or indicator is named by role rather than by index, so its name stays
			// stable if the collection order changes.
			if (m_reference.GetReferenceType() == Internal.DelayedReferenceType.Scale && IsMain)
				prefixes.Add("MainScale");
			else if (m_reference.GetReferenceType() == Internal.DelayedReferenceType.Indicator && IsMain)
				prefixes.Add("MainIndicator");
			else if (m_reference is Internal.DirectDelayedReference)
			{
				Internal.DirectDelayedReference reference = (Internal.DirectDelayedReference)m_reference;
				if (reference.ReferenceType != Internal.DelayedReferenceType.Gauge)
				{
					if (reference.ReferenceType == Internal.DelayedReferenceType.Scale)
					{
						prefixes.Add("Scale");
						prefixes.Add(reference.ScaleIndex);
					}
					else
					{
						// Non-scale elements use the reference type's name, then the owning scale
						// index if any, then the element index, e.g. "Section.0.3.".
						prefixes.Add(m_reference.GetReferenceType());
						if (reference.ScaleIndex != Internal.BaseDelayedReference.NullIndex)
							prefixes.Add(reference.ScaleIndex);
						prefixes.Add(reference.Index);
					}
				}
			}
			return prefixes;
		}

		public override string DisplayName 
		{
			get 
			{ 
				return Name;
			}
		}

		/// <summary>
		/// Gets the name of the property. 
		/// </summary>
		public override string Name 
		{ 
			// This name is the key that BindingManager uses to match platform bindings, so
			// changing its format detaches existing bindings.
			get 
			{
				StringBuilder builder = new StringBuilder();
				foreach (object b in GetPrefixes())
				{
					builder.Append(string.Format("{0}", b));
					builder.Append(c_propertySeparator);
				}
				builder.Append(m_reference.GetPropertyName());
				return builder.ToString();
			}
		}

		
		/// <summary>
		/// Gets an editor of the specified type for this specific property.
		/// </summary>
		public override object GetEditor( System.Type editorBaseType )
		{
			return InnerProperty.GetEditor(editorBaseType);
		}

		/// <summary>
		/// Gets the current value of the property on a component.
		/// </summary>
		public override object GetValue( object component )
		{
			return InnerProperty.GetValue(InnerElement);
		}

		/// <summary>
		/// Resets the value for this property of the component to the default value.
		/// </summary>
		public override void ResetValue( object component )
		{
			InnerProperty.ResetValue( InnerElement );
		}


		/// <summary>
		/// Sets the value of the component to a different value.
		/// </summary>
		public override void SetValue( object component, object value )
		{
			InnerProperty.SetValue(InnerElement, value);
		}

		/// <summary>
		/// Determines a value indicating whether the value of this property needs to be persisted.
		/// </summary>
		public override bool ShouldSerializeValue( object component )
		{
			// Nothing is persisted until the reference has been resolved by some earlier access,
			// which avoids resolving during serialization.
			return m_resolvedReference != null && InnerProperty.ShouldSerializeValue(InnerElement);
		}

		/// <summary>
		/// Gets the type of the component this property is bound to.
		/// </summary>
		public override System.Type ComponentType 
		{ 
			get 
			{ 
				return typeof(BaseGauge);
			}
		}

		/// <summary>
		/// Retrieves the type converter for this property.
		/// </summary>
		public override TypeConverter Converter 
		{
			get 
			{ 
                // Converter and PropertyType come from the reference's name-based type guess, not
                // from the resolved inner property.
                return TypeDescriptor.GetConverter(DelayedReference.GetPropertyType());
			}
		}


		/// <summary>
		/// Gets a value indicating whether the property is read-only.
		/// </summary>

		public override bool IsReadOnly
		{
			get 
			{ 
				return false;
			}
		}

		/// <summary>
		/// Gets the type of the property.
		/// </summary>
		public override System.Type PropertyType 
		{
			get 
			{
                return DelayedReference.GetPropertyType()	;
			}
		}

		#endregion
	}
}
