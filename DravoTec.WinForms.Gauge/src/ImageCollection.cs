namespace DravoTec.WinForms.Gauge {
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.Primitives;
    using System;
    using System.ComponentModel;
    using System.Drawing.Design;
    using System.Windows.Forms;
    using SysaVo.WinForms;
    using System.ComponentModel.Design;

    /// <summary>A collection of <tt>BaseImage</tt> objects.</summary>
    [Editor("DravoTec.Designer.Gauge.ImageCollectionEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
    public sealed class ImageCollection : BaseGaugeElementCollection {

        internal ImageCollection(BaseGauge gauge) : base(gauge) {
        }

        /// <summary>Gets the <tt>BaseImage</tt> at the specified index.</summary>
        /// <param name="index">The zero-based index of the
        /// <tt>BaseImage</tt> to retrieve.</param>
        /// <value>The <tt>BaseImage</tt> at the specified index.</value>
        /// <exception cref="System.ArgumentOutOfRangeException">The index parameter is less than zero.-or-index is equal
        /// to or greater than System.Collections.CollectionBase.Count.</exception>
        [NotifyParentProperty(true)]
        public BaseImage this[int index] {
            // The cast throws InvalidCastException if the underlying list holds something other
            // than a BaseImage.
            get { return (BaseImage)List[index]; }
        }

        /// <summary>Removes the specified <tt>BaseImage</tt> from the collection.</summary>
        /// <param name="image">The <tt>BaseImage</tt> to remove from the collection.</param>
        /// <exception cref="ArgumentException">The <paramref name="image"/>
        /// argument is <c>null</c>.</exception>
        public void Remove(BaseImage image) {
            base.Remove(image);
        }

        /// <summary>Returns the index of a specified <tt>BaseImage</tt> object in the collection.</summary>
        /// <param name="image">The <tt>BaseImage</tt> for which the index is returned.</param>
        /// <returns>The index of the specified <tt>BaseImage</tt>. If the <tt>BaseImage</tt>
        /// is not currently a member of the collection, it returns -1.</returns>
        public int IndexOf(BaseImage image) {
            return base.IndexOf(image);
        }

        /// <summary>Adds the specified <tt>BaseImage</tt> to the end of the collection.</summary>
        /// <param name="image">The <tt>BaseImage</tt> to add to the collection.</param>
		/// <returns>The zero-based index at which the value has been added.</returns>
        public int Add(BaseImage image) {
            return base.Add(image);
        }

        /// <summary>Inserts the specified <tt>BaseImage</tt> to the collection at the specified index.</summary>
        /// <param name="image">The <tt>BaseImage</tt> to add to the collection.</param>
        /// <param name="index">zero-based index where the value should be inserted.</param>
        public void Insert(int index, BaseImage image) {
            base.Insert(index, image);
        }
    
		/// <summary>Adds the specified <tt>BaseImage</tt>(s) to the collection.</summary>
		/// <param name="images">The <tt>BaseImage</tt> to add to the collection.</param>
		public void AddRange(BaseImage[] images) {
			// A null array throws NullReferenceException; a failure part way leaves the items
			// before it already added.
			foreach (BaseImage image in images) {
				this.Add(image);
			}
		}

		/// <summary>
		/// Determines whether this collection contains the specified image.
		/// </summary>
		/// <param name="image">The image.</param>
		/// <returns>
		/// True if successful.
		/// </returns>
		public bool Contains(BaseImage image) {
			return base.Contains(image);
		}
  
    }
}
