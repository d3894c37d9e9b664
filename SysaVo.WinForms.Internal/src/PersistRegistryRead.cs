/*
 * Reads persisted settings from a registry subtree for the PersistTextRead base class. Element and
 * attribute names both resolve to values of the current key, and child nodes are its subkey names.
 * ExpandNode and CollapseNode must be called in pairs. Expanding replaces m_key with the opened
 * subkey and returns the previous key as the token. Collapsing closes the subkey and restores that
 * token as the current key.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.Win32;

namespace SysaVo.WinForms.Internal
{
    [System.CLSCompliant(false)]
    public sealed class PersistRegistryRead : PersistTextRead
    {
        private RegistryKey m_key;

        /// <summary>
        /// OpenSubKey yields null when the subkey is missing, which makes Start return false.
        /// </summary>
        public PersistRegistryRead(RegistryKey parentKey, string value)
        {
            m_key = parentKey.OpenSubKey(value);
        }

        protected override object FindNode(string name)
        {
            return name;
        }

        protected override string GetElementValue(string name)
        {
            object value = m_key.GetValue(name);
            if (value == null)
                return null;
            return value.ToString();
        }

        protected override object ExpandNode(object node)
        {
            // A missing subkey returns null and leaves m_key unchanged, so there is nothing to
            // collapse afterwards.
            RegistryKey newKey = m_key.OpenSubKey((string)node);
            if (newKey == null)
                return null;

            RegistryKey oldKey = m_key;
            m_key = newKey;
            return oldKey;
        }

        protected override void CollapseNode(object oldValue)
        {
            m_key.Close();
            m_key = (RegistryKey)oldValue;
        }

        protected override string GetNodeName(object node)
        {
            return (string)node;
        }

        protected override string GetAttributeValue(string name)
        {
            return GetElementValue(name);
        }

        protected override IEnumerable Childs
        {
            get { return m_key.GetSubKeyNames(); }
        }

        /// <summary>
        /// Only RegistryKey tokens are closed; any other value is ignored.
        /// </summary>
        protected override void CloseValue(object value)
        {
            RegistryKey key = value as RegistryKey;
            if (key != null)
                key.Close();
        }

        public override void Close()
        {
            base.Close();
            if (m_key != null)
                m_key.Close();
        }

        public override bool Start(object mainObject, string signature)
        {
            if (m_key == null)
                return false;

            return base.Start(mainObject, signature);
        }
    }
}
