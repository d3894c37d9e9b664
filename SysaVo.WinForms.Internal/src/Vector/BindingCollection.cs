/*
 * Holds named values that push each new assignment out to registered object properties. A
 * BindingCollection finds or creates a Binding by name, AddEntry records target properties on that
 * Binding, and setting Value runs every recorded BindingEntry in the order it was added. Each
 * entry converts the value and writes it to its owner, or failing that to the owner's parent.
 */
using System;
using System.Collections;
using System.Drawing.Drawing2D;
using System.Collections.Generic;
using System.IO.IsolatedStorage;

namespace SysaVo.WinForms.Internal.Vector
{
    public sealed class Binding
    {
        object m_value;
        string m_name;
        /// <summary>
        /// One binding target: a property name on an owner object, with an optional converter and
        /// the argument passed to that converter.
        /// </summary>
        internal class BindingEntry
        {
            IXamlObject m_owner;
            string m_name;
            IValueConverter m_properties;
            object m_arg;
            public BindingEntry(IXamlObject owner, string name, IValueConverter properties, object arg)
            {
                m_owner = owner;
                m_name = name;
                m_properties = properties;
                m_arg = arg;
            }
            public void Apply(object value)
            {
                if (m_properties != null)
                    value = m_properties.Convert(value, m_arg);

                // The owner gets the first chance to accept the property. The parent is asked
                // through HandleChildValue only if the owner refuses, and if neither accepts, a
                // FormatException is thrown.
                if (m_owner.SetValue(m_name, value))
                    return;

                bool set = false;
                IXamlObject obj = m_owner.Parent as IXamlObject;
                if (obj != null)
                    set = obj.HandleChildValue(m_owner, m_name, value);

                if (!set)
                    throw new System.FormatException();
            }
        }
        List<BindingEntry> m_info;

        public Binding()
        {
            m_info = new List<BindingEntry>();
        }

        public string Name { get { return m_name; } set { m_name = value; } }
        public object Value
        {
            get
            {
                return m_value;
            }
            set
            {
                // The value is stored before any entry runs, so if an entry throws, Value already
                // returns the new value and the remaining entries are not updated.
                m_value = value;
                foreach (BindingEntry info in m_info)
                    info.Apply(value);
            }
        }

        internal void AddEntry(IXamlObject owner, string name, IValueConverter properties, object arg)
        {
            m_info.Add(new BindingEntry(owner, name, properties, arg));
        }
    }

    public sealed class BindingCollection : CollectionBase
    {
        public BindingCollection()
		{
		}

        /// <summary>
        /// Searches linearly with ordinal string equality and returns the first match, or null.
        /// </summary>
        public Binding this[string name]
        {
            get
            {
                foreach (Binding obj in List)
                    if (obj.Name == name)
                        return obj;
                return null;
            }
        }
        public Binding this[int index]
        {
            get
            {
                return (Binding)List[index];
            }
        }

        /// <summary>
        /// Find-or-create: adding a name that already exists returns the existing Binding, so each
        /// name appears only once in the list.
        /// </summary>
        public Binding Add(string name)
        {
            Binding obj = this[name];
            if (obj == null)
            {
                obj = new Binding();
                obj.Name = name;
                List.Add(obj);
            }
            return obj;
        }
    }
}
