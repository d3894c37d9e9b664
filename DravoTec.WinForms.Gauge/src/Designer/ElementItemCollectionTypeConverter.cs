/*
 * Shows an IList property in the property grid as "(Collection)" and expands it into one child row
 * per element, shown as "[0]", "[1]" and so on. Each row is an ElementItemPropertyDescriptor that
 * reads and writes its list slot by index. The descriptor subscribes to the element's own property
 * changes, so an edit inside an element raises a change on the list and notifies the owning gauge.
 * Subclasses supply their own descriptor through CreateElementItemDescriptor.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Globalization;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class ElementItemCollectionTypeConverter : TypeConverter {
		/// <summary>
		/// Item, PropertyType and GetValue read the list at the stored index on each call, so a
		/// replaced slot is seen at once. The descriptor name is taken from the element's ToString
		/// at construction.
		/// </summary>
		protected class ElementItemPropertyDescriptor : PropertyDescriptor {
			private readonly int m_index;
			private readonly IList m_list;
			private bool m_shouldSerialize = true;

			protected int Index { get { return this.m_index; } }
			protected IList List { get { return this.m_list; } }
			private object Item { get { return this.List[this.Index]; } }
			public override string DisplayName { get { return String.Format("[{0}]", this.Index); } }
			public override Type PropertyType { get { return this.List[this.Index].GetType(); } }
			public override Type ComponentType { get { return this.List.GetType(); } }
			public override bool IsReadOnly { get { return false; } }

			public override TypeConverter Converter { get { return TypeDescriptor.GetConverter(PropertyType); } }

			public ElementItemPropertyDescriptor(IList list, int index, Attribute[]  attributes) : base(list[index].ToString(), attributes) {
				m_index = index;
				m_list = list;

				PropertyDescriptorCollection props = TypeDescriptor.GetProperties(this.Item, attributes);

				// Adding an event handler for each property allows for listening to when some of these object properties change.
				foreach (PropertyDescriptor p in props) {
					// Handlers are attached to the element present when the descriptor is built,
					// one for each of its properties.
					p.AddValueChanged(this.Item, OnItemPropertyChanged);
				}
			}

			public override object GetValue(object component) {
				return Item;
			}

			/// <summary>
			/// Gauge notification happens only when the list itself implements IElement and has a
			/// related gauge. The outer gauge is notified if one exists, otherwise the related
			/// gauge.
			/// </summary>
			private void OnItemPropertyChanged(object sender, EventArgs e) {
				// Let the designer know that the object has changed and should be resaved.
				OnValueChanged(this.List, EventArgs.Empty);

				var element = this.List as IElement;
				if(element != null && element.RelatedGauge != null) {
					ShareUtils.NotifyComponentChange(element.RelatedGauge.OuterGauge == null ? element.RelatedGauge : element.RelatedGauge.OuterGauge);
				}
				
				this.m_shouldSerialize = true;
			}

			public override bool ShouldSerializeValue(object component) {
				return this.m_shouldSerialize;
			}

			public override void SetValue(object component, object value) {
				List[Index] = value;
			}

			public override bool CanResetValue(object component) {
				return false;
			}

			public override void ResetValue(object component) {}

			/// <summary>
			/// Marks the row so the grid refreshes the parent collection when this child changes.
			/// </summary>
			protected override void FillAttributes(IList attributeList) {
				base.FillAttributes(attributeList);
				attributeList.Add(new NotifyParentPropertyAttribute(true));
			}
		}

		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType) {
			if (destinationType == typeof(string)) {
				return true;
			}

			return base.CanConvertTo(context, destinationType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType) {
			if (destinationType == typeof(string)) {
				// The cast throws for a non-IList value, so only lists get the "(Collection)"
				// text.
				var _ = (IList)value; // (force cast exception to check that this is an IList)
				return string.Format("(Collection)");
			}

			return base.ConvertTo(context, culture, value, destinationType);
		}

		/// <summary>
		/// No context gives false, and an empty list gives false so no expander is shown. Any
		/// exception while reading the list, for example from a null value, falls through to true.
		/// </summary>
		public override bool GetPropertiesSupported(ITypeDescriptorContext context) {
			if(context == null) {
				return false;
			}
			try {
				var list = (IList)context.PropertyDescriptor.GetValue(context.Instance);
				return list.Count != 0;
			}
			catch(Exception) {}
			return true;
		}

		public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes) {
			var list = (IList)value;
			var col = new ArrayList();

			// One descriptor is built per index, in list order.
			for (int i = 0; i < list.Count; i++) {
				col.Add(this.CreateElementItemDescriptor(list, i,  attributes));
			}

			return new PropertyDescriptorCollection(((PropertyDescriptor[])col.ToArray(typeof(PropertyDescriptor))));
		}

		protected virtual ElementItemPropertyDescriptor CreateElementItemDescriptor(IList list, int index, Attribute[] attributes) {
			return new ElementItemPropertyDescriptor(list, index, attributes);
		}
	}
}
