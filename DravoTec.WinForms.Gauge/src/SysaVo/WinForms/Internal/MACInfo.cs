/*
 * Builds a machine fingerprint from WMI queries and compares it with the fingerprint stored in a
 * license. System.Management is loaded by reflection and wrapped in small ManagementObject and
 * ManagementObjectSearcher shims. AddMacInfo runs one query, lets an optional handler skip objects
 * or capture a value, and appends each property followed by '?'. GetMACInfo joins network adapter
 * MACs, computer maker and model, the OS serial and install date, and the system volume serial.
 * Check accepts an exact match, a shared MAC, or agreement of the remaining fields position by
 * position.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Text;

namespace SysaVo.WinForms.Internal
{
    internal struct MACInfo
    {
        /// <summary>
        /// Multi takes every matching object instead of only the first; Trim trims each property
        /// value.
        /// </summary>
        [Flags]
        private enum MACFlags
        {
            None = 0,
            Multi = 1,
            Trim = 2
        }

        /// <summary>
        /// The reflected type is resolved once, on first construction, and shared; a null instance
        /// creates an empty object. The indexer reads properties through Item.
        /// </summary>
        private class ManagementObject
        {
            private static Type m_managementObjectType;
            private object m_instance;

            public ManagementObject(object instance)
            {
                if (m_managementObjectType == null)
                {
                    var managementLib = Assembly.Load("System.Management, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a");
                    m_managementObjectType = managementLib.GetType("System.Management.ManagementObject");
                }
                this.m_instance = (instance != null) ? instance : Activator.CreateInstance(m_managementObjectType, null);
            }

            public object this[string propertyName]
            {
                get
                {
                    return m_managementObjectType.InvokeMember("Item",
                            BindingFlags.Instance | BindingFlags.Public | BindingFlags.GetProperty,
                            null, this.m_instance, new object[] { propertyName });
                }
            }
        }

        private class ManagementObjectSearcher : IDisposable
        {
            private static Type m_managementObjectSearcherType;
            private object m_instance;

            /// <summary>
            /// Creates the reflected searcher for a scope and a query; the type is cached the same
            /// way as in ManagementObject.
            /// </summary>
            public ManagementObjectSearcher(string scope, string query)
            {
                if (m_managementObjectSearcherType == null)
                {
                    var managementLib = Assembly.Load("System.Management, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a");
                    m_managementObjectSearcherType = managementLib.GetType("System.Management.ManagementObjectSearcher");
                }
                this.m_instance = Activator.CreateInstance(m_managementObjectSearcherType, new object[] { scope, query });
            }

            /// <summary>
            /// Wraps each result lazily as it is enumerated.
            /// </summary>
            public IEnumerable Get()
            {
                IEnumerable list = (IEnumerable)m_managementObjectSearcherType.InvokeMember("Get",
                                        BindingFlags.Instance | BindingFlags.Public | BindingFlags.InvokeMethod,
                                        null, m_instance, null);
                foreach (object o in list)
                {
                    yield return new ManagementObject(o);
                }
            }

            public void Dispose()
            {
                ((IDisposable)m_instance).Dispose();
            }
        }

        private delegate void MacEventHandler(MacEventArgs e);

        private class MacEventArgs : EventArgs
        {
            public ManagementObject ManagementObject { get; set; }
            public bool Skip { get; set; }
            public object Value { get; set; }
        }

        /// <summary>
        /// Appended after every value, so an empty value still keeps its position.
        /// </summary>
        private const char PartSeparator = '?';

        /// <summary>
        /// With two adapters the result looks like "mac1?mac2??maker?model?serial?date?vol?"; the
        /// extra '?' leaves an empty element that ends the MAC list when split. Any exception makes
        /// the method return null, which Check handles on its own.
        /// </summary>
        internal static string GetMACInfo()
        {
            var sb = new StringBuilder();
            try
            {
                const string q1 = "select MACAddress,Manufacturer from win32_networkadapter where Manufacturer<>'Microsoft'";
                AddMacInfo(q1, new[] { "MACAddress" }, sb, MACFlags.Multi, OnNetworkAdapter);
                sb.Append(PartSeparator);
                const string q2 = "select Manufacturer,Model from win32_computersystem";
                AddMacInfo(q2, new[] { "Manufacturer", "Model" }, sb, MACFlags.Trim, null);
                const string q3 = "select WindowsDirectory,SerialNumber,InstallDate from win32_operatingsystem";
                var winDir = (string)AddMacInfo(q3, new[] { "SerialNumber", "InstallDate" }, sb, MACFlags.None, OnOperatingSystem);
                if (winDir != null)
                {
                    // The first two characters of the Windows directory, a drive letter and colon
                    // such as "C:", select the system volume.
                    var q4 = string.Format(CultureInfo.CurrentCulture, "select VolumeSerialNumber from win32_logicaldisk where DriveType=3 and Name='{0}'", winDir.Substring(0, 2));
                    AddMacInfo(q4, new[] { "VolumeSerialNumber" }, sb, MACFlags.None, null);
                }
            }
            catch
            {
                return null;
            }

            return sb.ToString();
        }

        /// <summary>
        /// One MacEventArgs is reused for all objects, so the returned Value comes from the last
        /// object the handler saw. The handler must set Skip on every call for the skipping to
        /// work. Without a handler the method returns null.
        /// </summary>
        private static object AddMacInfo(string query, string[] propertyNames, StringBuilder sb, MACFlags flags, MacEventHandler handler)
        {
            using (var mo = new ManagementObjectSearcher(@"root\cimv2", query))
            {
                MacEventArgs e = null;
                if (handler != null)
                {
                    e = new MacEventArgs();
                }

                foreach (ManagementObject m in mo.Get())
                {
                    if (handler != null)
                    {
                        e.ManagementObject = m;
                        handler(e);
                        if (e.Skip)
                        {
                            continue;
                        }
                    }
                    foreach (string pn in propertyNames)
                    {
                        AddObject(m, pn, sb, flags);
                    }
                    // Without Multi, the loop stops after the first object that was not skipped.
                    if ((flags & MACFlags.Multi) == MACFlags.None)
                    {
                        break;
                    }
                }
                if (handler != null)
                {
                    return e.Value;
                }
            }
            return null;
        }

        /// <summary>
        /// A null or unreadable value adds nothing, but the separator is still appended, so later
        /// fields keep their position.
        /// </summary>
        private static void AddObject(ManagementObject managementObject, string propertyName, StringBuilder sb, MACFlags flags)
        {
            try
            {
                var val = (string)managementObject[propertyName];
                if ((flags & MACFlags.Trim) != 0)
                {
                    val = val.Trim();
                }
                sb.Append(val);
            }
            catch
            {
            }
            sb.Append(PartSeparator);
        }

        /// <summary>
        /// Skips adapters that lack a manufacturer or a MAC, those whose manufacturer starts with
        /// one fixed prefix, and those that cannot be read.
        /// </summary>
        private static void OnNetworkAdapter(MacEventArgs args)
        {
            try
            {
                var mode = (string)args.ManagementObject["Manufacturer"];
                var mac = (string)args.ManagementObject["MACAddress"];
                args.Skip = string.IsNullOrEmpty(mode) || string.IsNullOrEmpty(mac) || mode.StartsWith("VMware");
            }
            catch
            {
                args.Skip = true;
            }
        }

        /// <summary>
        /// Captures the Windows directory, which GetMACInfo uses to build the volume query.
        /// </summary>
        private static void OnOperatingSystem(MacEventArgs args)
        {
            try
            {
                args.Value = (string)args.ManagementObject["WindowsDirectory"];
            }
            catch
            {
            }
        }

        /// <summary>
        /// Fixed marker used in place of hardware data when the license has the MacInfoWeb flag.
        /// </summary>
        internal static string GetWebInfo()
        {
            return @"Web";
        }

        /// <summary>
        /// A null local fingerprint passes only non-Local licenses, and an exact match passes.
        /// Next, any element shared by both MAC lists, each read up to its first empty element,
        /// passes. Finally, the remaining elements are compared pairwise, ignoring case, starting
        /// two places after each list's empty element and stopping before each last element. The
        /// first mismatch ORs its 1-based pair number shifted left 28 into the error: the first
        /// pair gives 1&lt;&lt;28 and the third gives 3&lt;&lt;28.
        /// </summary>
        internal static bool Check(LicFlag licFlags, string macFromLicense, ref LicError licFlagError)
        {
            string macLocal;
            if ((licFlags & LicFlag.MacInfoWeb) != LicFlag.None)
            {
                macLocal = GetWebInfo();
            }
            else
            {
                macLocal = GetMACInfo();
            }

            if (macLocal == null)
            {
                return (licFlags & LicFlag.Local) == LicFlag.None;   // return true if license contain no local data
            }
            if (macLocal == macFromLicense)
            {
                return true;
            }

            string[] s1Array = macFromLicense.Split(PartSeparator);
            string[] s2Array = macLocal.Split(PartSeparator);
            int num2 = s1Array.Length - 1;
            int num3 = s2Array.Length - 1;
            int num4 = 0;
            int num5 = 0;
            foreach (string str in s1Array)
            {
                num4++;
                if (str.Length == 0)
                {
                    break;
                }
                num5 = 0;
                foreach (string str2 in s2Array)
                {
                    num5++;
                    if (str2.Length == 0)
                    {
                        break;
                    }
                    if (str == str2)
                    {
                        return true;
                    }
                }
            }
            int num6 = 1;
            int num7 = num4 + 1;
            int num8 = num5 + 1;
            while ((num7 < num2) && (num8 < num3))
            {
                string a = s1Array[num7];
                string b = s2Array[num8];
                if (string.Compare(a, b, true, CultureInfo.InvariantCulture) != 0)
                {
                    licFlagError |= (LicError)(num6 << 28);
                    TraceManager.TraceEvent(TraceEventType.Error,
                                            "Unable to match machine info with license: {0} != {1}", macLocal,
                                            macFromLicense);
                    return false;
                }
                num7++;
                num8++;
                num6++;
            }
            return true;
        }
    }
}
