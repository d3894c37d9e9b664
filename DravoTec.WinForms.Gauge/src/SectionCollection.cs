using System;
using System.ComponentModel;

using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Defines a collection of ranges.
	/// </summary>
	[Editor("DravoTec.Designer.Gauge.RangeCollectionEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
	public sealed class SectionCollection : ScaleElementCollection
	{
		/// <summary>
		/// Internal so that each collection is bound to the scale that owns it.
		/// </summary>
		internal SectionCollection(Scale scale) : base(scale) { }

		/// <summary>
		/// Gets the range at the specifed index.
		/// </summary>
		/// <param name="index">The zero-based index of the range.</param>
		[NotifyParentProperty(true)]
		public Section this[int index] => (Section)List[index];

		/// <summary>
		/// Adds the specified range to the collection.
		/// </summary>
		/// <param name="section">Section value to add.</param>
		/// <returns>The index of the added region.</returns>
		public int Add(Section section)
		{
			// Returns the index from the underlying list. No duplicate or null check is done here.
			return List.Add(section);
		}

		/// <summary>
		/// Inserts the specified range at the specified position in the list.
		/// </summary>
		/// <param name="index">The zero-based index at which the range should be inserted.</param>
		/// <param name="section">Section value.</param>
		public new void Insert(int index, Section section)
			=> base.Insert(index, section);

		/// <summary>
		/// Copies the elements of an array to the end of the list.
		/// </summary>
		/// <param name="sections">Array of sections to add.</param>
		public void AddRange(Section[] sections)
		{
			// A null array throws before anything is added; if one Add throws, the sections added
			// before it stay in the collection.
			foreach (Section section in sections)
				Add(section);
		}

		/// <summary>
		/// Removes the specified range from the list.
		/// </summary>
		/// <param name="section">Section value.</param>
		public new void Remove(Section section)
			=> base.Remove(section);

		/// <summary>
		/// Searches for the specified range and returns the zero-based index of the first occurrence.
		/// </summary>
		/// <param name="section">The range to locate.</param>
		/// <returns>The zero-based index of the first occurrence of the range within the entire collection,
		/// if found; otherwise, -1.</returns>
		public int IndexOf(Section section)
			=> base.IndexOf(section);

		/// <summary>
		/// Determines whether an range is in the collection.
		/// </summary>
		/// <param name="section">Specified range.</param>
		/// <returns>true if the <paramref name="section"/> range is in the collection; otherwise, false.</returns>
		public bool Contains(Section section)
			=> base.Contains(section);
	}
}
