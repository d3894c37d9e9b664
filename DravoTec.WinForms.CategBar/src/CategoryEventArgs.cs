/*
 * Carries the data of a category bar event: the category, the object inside it, the event kind and
 * a point. Only code in this assembly creates it. Category, object and event kind are fixed at
 * construction. The coordinates are internal fields and can be changed through the X and Y
 * setters.
 */
using DravoTec.WinForms.CategBar.Internal;
using System;

namespace DravoTec.WinForms.CategBar
{
    public sealed class CategoryEventArgs : EventArgs
    {
        private Category m_category;
        private ICategoryObject m_obj;
        private CategoryEvent m_categoryEvent;
        /// <summary>
        /// Internal fields so the bar can read or adjust the coordinates directly; the public X and
        /// Y properties reach the same values.
        /// </summary>
        internal int pointX;
        internal int pointY;
        internal CategoryEventArgs( Category category, Internal.ICategoryObject obj, CategoryEvent categoryEvent, 
                                    int x, int y)
        {
            m_category = category;
            m_obj = obj;
            m_categoryEvent = categoryEvent;
            pointX = x;
            pointY = y;
        }
        public Category Category
        {
            get
            {
                return m_category;
            }
        }
        public Internal.ICategoryObject CategoryObject
        {
            get
            {
                return m_obj;
            }
        }
        public CategoryEvent CategoryEvent
        {
            get
            {
                return m_categoryEvent;
            }
        }
        public int X
        {
            get
            {
                return pointX;
            }
            set
            {
                pointX = value;
            }
        }
        public int Y
        {
            get
            {
                return pointY;
            }
            set
            {
                pointY = value;
            }
        }
    }
}
