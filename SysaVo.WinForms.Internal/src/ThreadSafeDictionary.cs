/*
 * Wraps a Dictionary so that several threads can share it: reads take a reader lock, changes take
 * a writer lock, and each member releases its lock in a finally block. Every lock request is tried
 * up to five times with a short timeout, and each timeout is traced as a warning, the last one as
 * an error. Nothing here throws to the caller. A lock that cannot be obtained, or an exception
 * from the inner dictionary, is traced, and the member returns default, false or 0, or skips the
 * change.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace SysaVo.WinForms.Internal
{
    public class ThreadSafeDictionary<TKey, TValue> : IEnumerable<KeyValuePair<TKey, TValue>>
    {
        /// <summary>
        /// Attempts per lock request. With the timeouts below, a writer waits at most about 5 × 200
        /// ms = 1 s and a reader about 5 × 100 ms = 0.5 s before giving up.
        /// </summary>
        private const int maxRetries = 5;

        /// <summary>
        /// ReaderWriterLock admits many readers at once but a writer only alone. Its Acquire
        /// methods throw ApplicationException on timeout, which the two helpers below catch.
        /// </summary>
        private ReaderWriterLock readerWriterLock;			// the lock object protecting the dictionary	
        private Dictionary<TKey, TValue> dictionary;		// the underlying dictionary

        /// <summary>
        /// Instantiates a thread-safe dictionary from System.Collections.Generic.Dictionary<TKey, TValue>
        /// </summary>
        public ThreadSafeDictionary()
        {
            this.readerWriterLock = new ReaderWriterLock();
            this.dictionary = new Dictionary<TKey,TValue>();
        }

        /// <summary>
        /// Acquires writer lock on the dictionary (serializes read and write operations)
        /// </summary>
        /// <returns>Indicates whether the lock was successfully acquired or not</returns>
        private bool UpgradeLock()
        {
            // Each pass waits up to 200 ms. On success the caller owns the writer lock and must
            // release it with ReleaseWriterLock.
            for (int retries = 1; retries <= maxRetries; retries++)
            {
                try
                {
                    this.readerWriterLock.AcquireWriterLock(200);
                    return true;
                }
                catch (ApplicationException)
                {
                    // failed to acquire lock -- reporting to trace 
                    // (may report before timeout occurs, but that's OK)
                    TraceManager.TraceEvent(
                        retries < maxRetries ? System.Diagnostics.TraceEventType.Warning : System.Diagnostics.TraceEventType.Error,
                        "ThreadSafeDictionary: Timeout acquiring writer lock ({0}/{1})",
                        retries, maxRetries);
                }
            }
            // All attempts timed out. Callers then skip their work and release nothing, since no
            // lock is held.
            return false;
        }

        /// <summary>
        /// Acquires reader lock on the dictionary (blocks writers only)
        /// </summary>
        /// <returns>Indicates whether the lock was successfully acquired or not</returns>
        private bool DowngradeLock()
        {
            // Each pass waits up to 100 ms. The caller must pair success with ReleaseReaderLock.
            for (int retries = 1; retries <= maxRetries; retries++)
            {
                try
                {
                    this.readerWriterLock.AcquireReaderLock(100);
                    return true;
                }
                catch (ApplicationException)
                {
                    // failed to acquire lock -- reporting to trace 
                    // (may report before timeout occurs, but that's OK)
                    TraceManager.TraceEvent(
                        retries < maxRetries ? System.Diagnostics.TraceEventType.Warning : System.Diagnostics.TraceEventType.Error,
                        "ThreadSafeDictionary: Timeout acquiring reader lock ({0}/{1})",
                        retries, maxRetries);
                }
            }
            return false;
        }


        /// <summary>
        /// Gets or sets a value on the dictionary using an array-like intexer syntax
        /// </summary>
        /// <param name="key">The item key</param>
        /// <returns>The item associated with that key (or null if not found -- does not throw exceptions)</returns>
        public TValue this[TKey key]
        {
            // A missing key gives default(TValue), since TryGetValue sets it so. A null key gives
            // the same, because the inner dictionary throws and this is traced, and so does a lock
            // timeout. Callers cannot tell these cases from a stored default.
            get 
            {
                if (DowngradeLock())
                {
                    try
                    {
                        TValue value;
                        dictionary.TryGetValue(key, out value);
                        return value;
                    }
                    catch (Exception e)
                    {
                        TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                            "Cannot read from ThreadSafeDictionary ({0})",
                            e.Message);
                    }
                    finally
                    {
                        readerWriterLock.ReleaseReaderLock();
                    }
                }
                return default(TValue);
            }
            set 
            {
                if(UpgradeLock())
                {
                    try
                    {
                        // Adds the key or replaces its value. If the writer lock was not obtained,
                        // the assignment is dropped with only the trace entries to show it.
                        dictionary[key] = value;
                    }
                    catch (Exception e)
                    {
                        TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                            "Cannot write to ThreadSafeDictionary ({0})",
                            e.Message);
                    }
                    finally
                    {
                        readerWriterLock.ReleaseWriterLock();
                    }
                }
            }
        }

        public bool Remove(TKey key) {
            if (UpgradeLock()) 
            {
                try
                {
                    // True only if the key was present and removed. A lock timeout or an exception
                    // also yields false.
                    return dictionary.Remove(key);
                }
                catch (Exception e)
                {
                    TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                        "Cannot remove from ThreadSafeDictionary ({0})",
                        e.Message);
                }
                finally
                {
                    readerWriterLock.ReleaseWriterLock();
                }
            }
            return false;
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            if (DowngradeLock())
            {
                try
                {
                    // If this throws, the catch traces the error and control falls through to the
                    // end of the method, where value is reset to default and false is returned.
                    return dictionary.TryGetValue(key, out value);
                }
                catch (Exception e)
                {
                    TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                        "Cannot read from ThreadSafeDictionary ({0})",
                        e.Message);
                }
                finally
                {
                    readerWriterLock.ReleaseReaderLock();
                }
            }
            value = default(TValue);
            return false;
        }

        public void Clear()
        {
            if (UpgradeLock())
            {
                try
                {
                    // A lock timeout leaves the contents unchanged, with no sign to the caller
                    // beyond the trace.
                    dictionary.Clear();
                }
                catch (Exception e)
                {
                    TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                        "Cannot clear ThreadSafeDictionary ({0})",
                        e.Message);
                }
                finally
                {
                    readerWriterLock.ReleaseWriterLock();
                }
            }
        }

        public bool ContainsKey(TKey key)
        {
            if (DowngradeLock())
            {
                try
                {
                    return dictionary.ContainsKey(key);
                }
                catch (Exception e)
                {
                    TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                        "Cannot perform key lookup in ThreadSafeDictionary ({0})",
                        e.Message);
                }
                finally
                {
                    readerWriterLock.ReleaseReaderLock();
                }
            }
            return false;
        }

        public int Count
        {
            get 
            {
                if (DowngradeLock())
                {
                    try
                    {
                        // The count can be stale as soon as the reader lock is released. 0 also
                        // stands for a lock timeout.
                        return dictionary.Count;
                    }
                    catch (Exception e)
                    {
                        TraceManager.TraceEvent(System.Diagnostics.TraceEventType.Error,
                            "Cannot obtain count ThreadSafeDictionary ({0})",
                            e.Message);
                    }
                    finally
                    {
                        readerWriterLock.ReleaseReaderLock();
                    }
                }
                return 0;
            }
        }

        #region IEnumerable<KeyValuePair<TKey, TValue>> Members

        IEnumerator<KeyValuePair<TKey, TValue>> IEnumerable<KeyValuePair<TKey, TValue>>.GetEnumerator()
        {
            // As an iterator, this body first runs on the first MoveNext, not when GetEnumerator
            // is called. The reader lock is then held for the whole enumeration and freed by the
            // finally block when the loop ends or the enumerator is disposed. While it is held,
            // writers on other threads wait, and a setter, Remove or Clear that times out five
            // times is skipped. If the lock is not obtained, the sequence is empty.
            if (DowngradeLock()) {
                try
                {
                    foreach(KeyValuePair<TKey, TValue> item in dictionary)
                    {
                        yield return item;
                    }
                }
                finally
                {
                    readerWriterLock.ReleaseReaderLock();
                }
            }
        }

        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            // Forwards to the generic enumerator so both interfaces share the same locking.
            return ((IEnumerable<KeyValuePair<TKey, TValue>>)this).GetEnumerator();
        }

        #endregion
    }
}
