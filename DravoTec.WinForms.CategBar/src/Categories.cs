/*
 * Holds a category bar's categories in an array that grows by one slot for each added category.
 * New categories are always created against the owning bar passed to the constructor. Lookups go
 * by position or by reference identity. Enumeration walks the array that is current when
 * enumeration starts.
 */
using System.Collections;
using System;

namespace DravoTec.WinForms.CategBar
{
    public sealed class Categories : IEnumerable
    {
        /// <summary>
        /// Always non-null; starts as an empty array and is replaced, not resized in place, on each
        /// add or clear.
        /// </summary>
        internal Category [] items; // the collection as an array of category objects
        private CategoryBar m_categBar; // the owner control

        internal Categories( CategoryBar categBar)
        {
            items = new Category[0];
            m_categBar = categBar;
        }

        #region "PUBLIC PROPERTIES"
        public Category this[ int n]
        {
            get
            {
                // An index past the end yields null instead of throwing; a negative index still
                // reaches the array and throws.
                if (n >= items.Length)
                    return null;
                return  items[n];
            }
        }
        public int Count
        {
            get
            {
                return items.Length;
            }
        }
        #endregion

        #region "PUBLIC OPERATIONS"
        public void               Clear()
        {
            // Drops all entries by swapping in an empty array; the categories themselves and the
            // owner bar are not notified.
            items = new Category[0];
        }

        /// <summary>
        /// Private helper that copies into a new array one slot longer, so each add costs time
        /// proportional to the count. An enumerator obtained earlier keeps walking the old array.
        /// </summary>
        void                      Add( Category category)
        {
            int n = items.Length;
            Category[] newArray = new Category[n + 1];
            global::System.Array.Copy( items, 0, newArray, 0, n);
            items = newArray;
            items[n] = category;
        }

        public Category           Add()
        {
            // Binds the new category to this collection's owner bar before appending it at the
            // end.
            Category category = new Category(m_categBar);
            Add( category);
            return category;
        }

        /// <summary>
        /// Compares by reference, so only the same instance matches; returns -1 when the category
        /// is absent.
        /// </summary>
        public int                IndexOf( Category category)
        {
            for( int i = 0; i < items.Length; i++)
                if (category == items[i])
                    return i;
            return -1;
        }
        #endregion

        #region IEnumerable Members
        IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return items.GetEnumerator();
        }

        #endregion
    }
}
