using System;

namespace DravoTec.WinForms.Gauge {
	/// <summary>
	/// Defines a collection of <see cref="DravoTec.WinForms.Gauge.RadialScale"/> objects.
	/// </summary>
	public sealed class RadialScaleCollection: ScaleCollection {
		/// <summary>
		/// Only the library can construct this collection, and it is always bound to the
		/// RadialGauge passed to the base collection.
		/// </summary>
		internal RadialScaleCollection(RadialGauge gauge): base(gauge) {
		}

		/// <summary>
		/// Gets the <see cref="RadialScale"/> item.
		/// </summary>
		/// <param name="index">Index value into the collection.</param>
		/// <value><see cref="RadialScale"/> object.</value>
		[System.ComponentModel.NotifyParentPropertyAttribute( true )] 
		public RadialScale this[int index] {
			// The indexer is read-only; replace an entry with Remove followed by Insert.
			get {
				// The cast throws InvalidCastException if the underlying list holds an item that
				// is not a RadialScale.
				return ( RadialScale )List[index];
			}
		}

		/// <summary>
		/// Removes the specified <see cref="RadialScale"/> object from the collection.
		/// </summary>
		/// <param name="scale">Scale object in the collection to remove.</param>
		public void Remove(RadialScale scale) {
			// Typed wrapper so callers can pass only a RadialScale to the base removal.
			base.Remove(scale);
		}

		/// <summary>
		/// Determines the index of a specific item in the collection.
		/// </summary>
		/// <param name="scale">Scale object in the collection to find the index of.</param>
		public int IndexOf(RadialScale scale) {
			return(base.IndexOf(scale));
		}

		/// <summary>
		/// Adds a <see cref="RadialScale"/> object to collection.
		/// </summary>
		/// <param name="scale">Scale object to add into collection.</param>
		public int Add(RadialScale scale) {
			// Returns the index the base collection assigns to the added scale.
			return(base.Add(scale));
		}

		/// <summary>
		/// Inserts a scale object into the collection at the desired position.
		/// </summary>
		/// <param name="index">Zero-based index to where to insert the scale.</param>
		/// <param name="scale"><see cref="RadialScale"/> object to insert.</param>
		public void Insert(int index, RadialScale scale) {
			base.Insert(index, scale);
		}

		/// <summary>
		/// Adds an array of scale objects to the end of the collection.
		/// </summary>
		/// <param name="scales">Array of <see cref="RadialScale"/> objects.</param>
		public void AddRange(RadialScale[] scales) {
			// Typed wrapper so only RadialScale arrays reach the base AddRange.
			base.AddRange(scales);
		}

		/// <summary>
		/// Determines whether an element is in the <see cref="RadialScaleCollection"/> instance.
		/// </summary>
		/// <param name="scale">Scale object to locate in the collection.</param>
		/// <returns>true if scale is found in the collection; otherwise, false</returns>
		public bool Contains(RadialScale scale) {
			return base.Contains(scale);
		}
	}
}
