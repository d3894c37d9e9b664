namespace DravoTec.WinForms.Gauge
{
	using System;
	using System.ComponentModel;

	/// <summary>
	/// Defines a collection of LinearScale. 
	/// </summary>
	public sealed class LinearScaleCollection : ScaleCollection
	{
		#region Constructors
		/// <summary>
		/// Only a LinearGauge can own this collection, and it becomes the parent gauge of every
		/// added scale.
		/// </summary>
		internal LinearScaleCollection(LinearGauge gauge) : base(gauge)
		{
		}
		#endregion

		#region Public properties
		/// <summary>
		/// Gets a certain LinearScale at given index. 
		/// </summary>
		[NotifyParentProperty(true)]
		public LinearScale this[Int32 index]
		{
			get
			{
				// Casts the stored item; the typed Add and Insert methods accept only LinearScale.
				return (LinearScale) List[index];
			}
		}

		/// <summary>
		/// Removes the specified LinearScale from the collection.
		/// </summary>
		/// <param name="scale">The LinearScale to remove from the collection.</param>
		public void Remove(LinearScale scale)
		{
			base.Remove(scale);
		}

		/// <summary>
		/// Returns the index of the specified LinearScale in the collection. 
		/// </summary>
		/// <param name="scale">The LinearScale to find in the collection.</param>
		/// <returns>The index of the LinearScale if it was found; otherwise, -1.</returns>
		public Int32 IndexOf(LinearScale scale)
		{
			return base.IndexOf(scale);
		}

		/// <summary>
		/// Places the specified LinearScale at the end of the collection. 
		/// </summary>
		/// <param name="scale">The LinearScale to place in the collection.</param>
		/// <returns>The index of the added LinearScale.</returns>
		public int Add(LinearScale scale)
		{
			return base.Add(scale);
		}

		/// <summary>
		/// Places the specified LinearScale at a specific location in the collection.
		/// </summary>
		/// <param name="index">The location to insert the LinearScale.</param>
		/// <param name="scale">The LinearScale to insert in the collection.</param>
		public void Insert(Int32 index, LinearScale scale)
		{
			base.Insert(index, scale);
		}

		/// <summary>
		/// Adds the array of LinearScale at the end of the collection. 
		/// </summary>
		/// <param name="scales">The array of LinearScale.</param>
		public void AddRange(LinearScale[] scales)
		{
			// Scales are added one at a time, so each insertion runs its own parent gauge
			// assignment; a null array throws.
			foreach(LinearScale scale in scales)
			{
				Add(scale);
			}
		}

		/// <summary>
		/// Determines whether the specified LinearScale is in the collection. 
		/// </summary>
		/// <param name="scale">The LinearScale to locate in the collection</param>
		/// <returns>true if the LinearScale is found in the collection; otherwise, false. </returns>
		public bool Contains(LinearScale scale)
		{
			return base.Contains(scale);
		}
		#endregion
	}
}
