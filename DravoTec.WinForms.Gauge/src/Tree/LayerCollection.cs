/*
 * Holds layer keys in paint order and keeps each indexed element's LayerIndex equal to its
 * position, invalidating the related gauge's tree after each change. Glare and InvisibleLayerKey
 * are layer keys; any two Glare instances compare equal.
 */
using System.Collections.ObjectModel;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Tree {
    public sealed class LayerCollection: Collection<ILayerableElement> {

        internal bool IsSerializing { get; set; }

		internal BaseGauge RelatedGauge { get; set; }

        /// <summary>
        /// An item without an index takes the insert position. Unless serializing, every item from
        /// index onward is renumbered. Example: inserting X at 1 into [A, B, C] gives [A, X, B, C]
        /// and sets X=1, B=2, C=3. While serializing, items keep the indices they carry.
        /// </summary>
        protected override void InsertItem(int index, DravoTec.WinForms.Gauge.Tree.ILayerableElement item) {            
            ILayerableIndexedElement indexedItem = item as ILayerableIndexedElement;

            if ((indexedItem != null) && (indexedItem.LayerIndex == -1)) {
                indexedItem.LayerIndex = index;
            }

            base.InsertItem(index, item);
            
            if (!IsSerializing) {
                for (int i = index; i < base.Count; i++) {
                    if (base[i] is ILayerableIndexedElement) {
                        (base[i] as ILayerableIndexedElement).LayerIndex = i;
                    }
                }
				if (RelatedGauge != null) {
					RelatedGauge.InvalidateTree();
				}
            }
        }

        /// <summary>
        /// The replaced item is marked unindexed (-1). The new item takes the slot's index only
        /// when not serializing.
        /// </summary>
        protected override void SetItem(int index, DravoTec.WinForms.Gauge.Tree.ILayerableElement item) {
            if (base[index] is ILayerableIndexedElement) {
                (base[index] as ILayerableIndexedElement).LayerIndex = -1;
            }

            base.SetItem(index, item);

            if (!IsSerializing) {
                if (item is ILayerableIndexedElement) {
                    (item as ILayerableIndexedElement).LayerIndex = index;
                }
				if (RelatedGauge != null) {
					RelatedGauge.InvalidateTree();
				}
            }
        }

        /// <summary>
        /// The removed item is marked unindexed. Unlike insert and set, renumbering and
        /// invalidation here run even while serializing.
        /// </summary>
        protected override void RemoveItem(int index) {
            if (base[index] is ILayerableIndexedElement) {
                (base[index] as ILayerableIndexedElement).LayerIndex = -1;
            }

            base.RemoveItem(index);

            for (int i = index; i < base.Count; i++) {
                if (base[i] is ILayerableIndexedElement) {
                    (base[i] as ILayerableIndexedElement).LayerIndex = i;
                }
            }

			if (RelatedGauge != null) {
				RelatedGauge.InvalidateTree();
			}
        }
    }

	/// <summary>
	/// Displays the glare above the gauge's content.
	/// </summary>
	public class Glare : ILayerableElement {
		/// <summary>
		/// Every Glare equals every other, and all share one hash code, so a hash-based collection
		/// holds at most one Glare key.
		/// </summary>
		public override bool Equals(object obj) {
			return obj is Glare;
		}

		public override int GetHashCode() {
			return typeof(Glare).GetHashCode();
		}

		/// <summary>
		/// Gets or sets the type of the layer cache.
		/// </summary>
		/// <value>The type of the layer cache.</value>
		[System.ComponentModel.DefaultValue(LayerCacheType.None)]
		[System.ComponentModel.Category("Caching")]
		public LayerCacheType LayerCacheType { get; set; }
	}


    /// <summary>
    /// Serves as the key of a layer that has no related element.
    /// </summary>
    public class InvisibleLayerKey : ILayerableElement {
        /// <summary>
        /// Gets or sets the type of the layer cache.
        /// </summary>
        /// <value>The type of the layer cache.</value>
        [System.ComponentModel.DefaultValue(LayerCacheType.None)]
        [System.ComponentModel.Category("Caching")]
		public LayerCacheType LayerCacheType { get; set; }
    }
}
