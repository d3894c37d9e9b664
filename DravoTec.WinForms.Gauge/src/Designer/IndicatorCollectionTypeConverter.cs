/*
 * Expands indicator lists like other element collections. It replaces a slot by removing and
 * reinserting the element while the gauge core service permits removal of the main object.
 */
using System.Collections;
using DravoTec.WinForms.Gauge.Designer.Proxies;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer {
	internal class IndicatorCollectionTypeConverter : ElementItemCollectionTypeConverter {
		private class IndicatorPropertyDescriptor : ElementItemPropertyDescriptor {
			public IndicatorPropertyDescriptor(IList list, int index, System.Attribute[] attributes) : base(list, index, attributes) {}

			/// <summary>
			/// The service is obtained through a ProviderProxy over the list. Removal is permitted
			/// only between the two AllowMainObjectRemoval calls. RemoveAt followed by Insert at
			/// the same index keeps the list length and order.
			/// </summary>
			public override void SetValue(object component, object value) {
				var proxy = new ProviderProxy(this.List);
				var service = (IGaugeCoreService)proxy.GetService(typeof(IGaugeCoreService));
				service.AllowMainObjectRemoval(true, this.List);
				List.RemoveAt(Index);
				List.Insert(Index, value);
				service.AllowMainObjectRemoval(false, this.List);
			}
		}

		protected override ElementItemPropertyDescriptor CreateElementItemDescriptor(IList list, int index, System.Attribute[] attributes) {
			return new IndicatorPropertyDescriptor(list, index, attributes);
		}
	}
}
