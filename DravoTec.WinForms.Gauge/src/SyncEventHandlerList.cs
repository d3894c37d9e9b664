/*
 * Stores event delegates by key in an EventHandlerList that is created on first add. Each add,
 * remove and lookup runs inside a lock on the object given at construction. With no lock object,
 * as with the parameterless constructor, the same operations run without any synchronization.
 */
using System;
using System.ComponentModel;

namespace DravoTec.WinForms.Gauge
{
	internal class SyncEventHandlerList
	{
		private EventHandlerList m_events;
		readonly object m_lock;

		public SyncEventHandlerList() : this(null)
		{
		}

		public SyncEventHandlerList(object _lock)
		{
			m_lock = _lock;
		}

		public object SyncRoot
		{
			get
			{
				return m_lock;
			}
		}

		private void AddHandlerInternal(object key, Delegate value)
		{
			// The list is created only when the first handler arrives, so an instance that never
			// gets one allocates nothing.
			if (m_events == null)
			{
				m_events = new EventHandlerList();
			}
			m_events.AddHandler(key, value);
		}

		public void AddHandler(object key, Delegate value)
		{
			if (SyncRoot != null)
			{
				lock (SyncRoot)
				{
					AddHandlerInternal(key, value);
				}
			}
			else
			{
				AddHandlerInternal(key, value);
			}
		}

		private void RemoveHandlerInternal(object key, Delegate value)
		{
			// Removing before any add does nothing and does not create the list.
			if (m_events != null)
			{
				m_events.RemoveHandler(key, value);
			}
		}

		public void RemoveHandler(object key, Delegate value)
		{
			if (SyncRoot != null)
			{
				lock (SyncRoot)
				{
					RemoveHandlerInternal(key, value);
				}
			}
			else
			{
				RemoveHandlerInternal(key, value);
			}
		}

		private Delegate GetDelegateInternal(object key)
		{
			if (m_events == null)
				return null;
			return m_events[key];
		}

		/// <summary>
		/// Returns null when no handler was ever added or none is registered for the key. The lock
		/// covers only the lookup, not the later invocation of the returned delegate.
		/// </summary>
		public Delegate this[object key]
		{
			get
			{
				Delegate value;
				if (SyncRoot != null)
				{
					lock (SyncRoot)
					{
						value = GetDelegateInternal(key);
					}
				}
				else
				{
					return GetDelegateInternal(key);
				}
				return value;
			}
		}
	}
}
