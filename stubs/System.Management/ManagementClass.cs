// Stands in for the WMI classes of Windows' System.Management that GetSerialPorts
// (RealTimeDeadweightSystem/src/Utilities.vb) uses: ManagementClass("WIN32_PnPEntity"),
// GetInstances(), and the indexer of each ManagementObject. Mono's own System.Management throws
// NotImplementedException.
//
// The instances of WIN32_PnPEntity are the serial ports present on this machine: each link named
// COMn in the current folder (where Mono's SerialPort opens a port named COMn). The device behind
// a port describes itself in $TMPDIR/ftdibus/<its pty path with '/' as '_'> (the device stand-in,
// stubs/panther_device.py, writes it: PNPDeviceID, Description, Manufacturer, Service); a port with
// no such description is listed as a standard communications port.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace System.Management
{
    /// <summary>The properties of one WMI instance, by name.</summary>
    public class ManagementBaseObject
    {
        internal readonly Dictionary<string, object> Properties =
            new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal ManagementBaseObject()
        {
        }

        /// <summary>A property's value; null where the instance has none.</summary>
        public object this[string propertyName] => Properties[propertyName];
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal ManagementObject()
        {
        }
    }

    /// <summary>A WMI class; only WIN32_PnPEntity (serial ports) has instances here.</summary>
    public class ManagementClass : ManagementObject
    {
        const string PortsClassGuid = "{4d36e978-e325-11ce-bfc1-08002be10318}";
        static readonly Regex PortName = new Regex("^COM[0-9]+$", RegexOptions.IgnoreCase);

        readonly string className;

        public ManagementClass(string path)
        {
            className = path;
        }

        public ManagementObjectCollection GetInstances()
        {
            var instances = new List<ManagementBaseObject>();
            if (string.Equals(className, "Win32_PnPEntity", StringComparison.OrdinalIgnoreCase))
            {
                string folder = Directory.GetCurrentDirectory();
                foreach (string path in Directory.GetFileSystemEntries(folder).OrderBy(p => p, StringComparer.Ordinal))
                {
                    string name = Path.GetFileName(path);
                    if (PortName.IsMatch(name) && File.Exists(path))
                        instances.Add(SerialPortEntity(name, Target(path)));
                }
            }
            return new ManagementObjectCollection(instances);
        }

        static ManagementObject SerialPortEntity(string port, string device)
        {
            Dictionary<string, string> described = Describe(device);
            string pnpId;
            if (!described.TryGetValue("PNPDeviceID", out pnpId))
            {
                pnpId = @"ACPI\PNP0501\" + port.Substring(3);
                described["Description"] = "Communications Port";
                described["Manufacturer"] = "(Standard port types)";
                described["Service"] = "Serial";
            }
            string description = described.TryGetValue("Description", out string d) ? d : "USB Serial Port";
            var entity = new ManagementObject();
            var p = entity.Properties;
            p["Caption"] = description + " (" + port + ")";
            p["ClassGuid"] = PortsClassGuid;
            p["ConfigManagerErrorCode"] = 0u;
            p["ConfigManagerUserConfig"] = false;
            p["CreationClassName"] = "Win32_PnPEntity";
            p["Description"] = description;
            p["DeviceID"] = pnpId;
            p["ErrorCleared"] = null;
            p["ErrorDescription"] = null;
            p["InstallDate"] = null;
            p["LastErrorCode"] = null;
            p["Manufacturer"] = described.TryGetValue("Manufacturer", out string m) ? m : null;
            p["Name"] = description + " (" + port + ")";
            p["PNPDeviceID"] = pnpId;
            p["PowerManagementSupported"] = null;
            p["Service"] = described.TryGetValue("Service", out string s) ? s : null;
            p["Status"] = "OK";
            p["StatusInfo"] = null;
            p["SystemCreationClassName"] = "Win32_ComputerSystem";
            p["SystemName"] = Environment.MachineName.ToUpperInvariant();
            return entity;
        }

        /// <summary>The key=value lines the device behind the port wrote about itself.</summary>
        static Dictionary<string, string> Describe(string device)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string file = Path.Combine(Environment.GetEnvironmentVariable("TMPDIR") is string t && t != "" ? t : "/tmp",
                                       "ftdibus", device.Trim('/').Replace('/', '_'));
            if (!File.Exists(file))
                return values;
            foreach (string line in File.ReadAllLines(file))
            {
                int eq = line.IndexOf('=');
                if (eq > 0)
                    values[line.Substring(0, eq)] = line.Substring(eq + 1);
            }
            return values;
        }

        [DllImport("libc", SetLastError = true)]
        static extern IntPtr realpath(string path, IntPtr resolved);

        [DllImport("libc")]
        static extern void free(IntPtr pointer);

        /// <summary>The device file a port name stands for, with every link followed.</summary>
        static string Target(string path)
        {
            IntPtr resolved = realpath(path, IntPtr.Zero);
            if (resolved == IntPtr.Zero)
                return path;
            try
            {
                return Marshal.PtrToStringAnsi(resolved);
            }
            finally
            {
                free(resolved);
            }
        }
    }

    public class ManagementObjectCollection
    {
        readonly List<ManagementBaseObject> items;

        internal ManagementObjectCollection(List<ManagementBaseObject> items)
        {
            this.items = items;
        }

        public ManagementObjectEnumerator GetEnumerator() => new ManagementObjectEnumerator(items);

        public class ManagementObjectEnumerator
        {
            readonly List<ManagementBaseObject> items;
            int index = -1;

            internal ManagementObjectEnumerator(List<ManagementBaseObject> items)
            {
                this.items = items;
            }

            public ManagementBaseObject Current => items[index];

            public bool MoveNext() => ++index < items.Count;
        }
    }
}
