/*
 * Keeps one instance of T per string key. GetInstance looks the key up under a lock; on the first
 * request it creates T through its parameterless constructor, stamps the key and stores it, so
 * later calls with the same key get that same object.
 */
using System;
using System.Collections.Generic;

namespace SysaVo.WinForms.Internal
{
    public abstract class Multiton<T> where T : Multiton<T>, new()
    {
        private static readonly object locker = new object();
        /// <summary>
        /// Static fields are separate for each closed T, so each derived type has its own key space
        /// and lock.
        /// </summary>
        private static readonly Dictionary<string, T> instances = new Dictionary<string, T>();

        private String key;

        public String MultitonKey
        {
            get { return key; }
            private set { key = value; }
        }

        public static T GetInstance(string key)
        {
            T instance;
            lock (locker)
            {
                if (!instances.TryGetValue(key, out instance))
                {
                    instance = new T();
                    instance.MultitonKey = key;
                    instances.Add(key, instance);
                }
                return instance;
            }
        }

        protected Multiton()
        {
        }
    }
    
}
