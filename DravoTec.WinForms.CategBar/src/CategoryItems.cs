/*
 * Holds the child items of a list or of an item in an ArrayList, stamping each added or
 * auto-created item with the owning list and parent. Reading past the end, or raising Count, fills
 * the gap with new blank items. Removing an item keeps the owning list's SelectedIndex on the same
 * item.
 */
using System;
using System.Collections;

namespace DravoTec.WinForms.CategBar
{
	/// <summary>
	/// Summary description for Items.
	/// </summary>
	public sealed class CategoryItems: System.Collections.IEnumerable
	{		
		public CategoryItems()
		{
			itemList = new ArrayList(4);
		}

		public CategoryItems(CategoryItem dad): this()
		{
			this.parentItem = dad;
			// With a null parent no owning list is taken.
			if(dad != null)
				listOwner = dad.listRef;
		}

		public CategoryItems(CategoryList list): this()
		{
			listOwner = list;
		}

		public CategoryItem this[int n]
		{
			get
			{
				// Grows on demand. Example: with Count 2, this[5] appends 4 items, leaving Count
				// 6.
				if(Count <= n)AdjustSize(n+1);
				return (CategoryItem)itemList[n];
			}
		}

		public int Count
		{
			get
			{ return itemList.Count; }
			set
			{
				int sz = itemList.Count;
				// Shrinking drops items from the tail; growing appends blank items.
				if(sz > value) itemList.RemoveRange(value, sz - value);
				else	if(sz < value)AdjustSize(value);
			}
		}

		public void Clear()
		{
			itemList.Clear();
			// The selection index is reset along with the items.
			listOwner.SelectedIndex = -1;
		}

		public CategoryItem Add()
		{
			CategoryItem item = new CategoryItem(listOwner, this.parentItem);
			itemList.Add(item);
			return item;
		}

		public void Add(CategoryItem item)
		{
			// Overwrites any earlier list and parent of the item with this collection's.
			item.listRef = listOwner;
			item.parentNode = this.parentItem;
			itemList.Add(item);
		}

		public void Remove(CategoryItem item)
		{
			int n = IndexOf(item);
			if(n != -1) RemoveAt(n);
		}

		public void RemoveAt(int index)
		{
			// A selection equal to the removed index is cleared; a selection after it is
			// shifted down and stays on the same item.
			int selected = listOwner.SelectedIndex;
			if(selected >= index) listOwner.SelectedIndex = -1;
			itemList.RemoveAt(index);
			// Example: with 5 selected, RemoveAt(2) leaves 4 selected; with 2 selected, the
			// selection stays -1.
			if(selected > index) listOwner.SelectedIndex = selected - 1;
		}

		/// <summary>
		/// Returns the index of the first item whose Text equals the string exactly, or -1 if none
		/// does.
		/// </summary>
		public int FindText(string text)
		{
			int n = 0;
			foreach(CategoryItem item in itemList)
			{
				if(item.Text == text) return n;
				n++;
			}
			return -1;
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return itemList.GetEnumerator();
		}

		/// <summary>
		/// Appends items until Count reaches n; does nothing when Count is already n or more.
		/// </summary>
		void AdjustSize(int n)
		{
			int sz = itemList.Count;
			while(sz < n)
			{
				itemList.Add(new CategoryItem(listOwner, this.parentItem));
				sz++;
			}
		}

		public int IndexOf(CategoryItem item)
		{
			return itemList.IndexOf(item);
		}

		internal ArrayList itemList;
		internal CategoryItem parentItem;
		internal CategoryList listOwner;
	}
}
