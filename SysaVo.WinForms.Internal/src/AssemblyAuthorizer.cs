using System;
using System.IO;
using System.Reflection;

namespace SysaVo.WinForms.Internal
{
    /// <summary>
    /// Decides which assemblies the serializers and the context menus may take types from while
    /// loading: the framework's own assemblies and the assemblies that sit in the application's
    /// folder or in the folder of this library.
    /// </summary>
    public static class AssemblyAuthorizer
    {
        // Public key tokens of the .NET Framework assemblies.
        private static readonly string[] frameworkTokens = new[] { "b77a5c561934e089", "b03f5f7f11d50a3a", "31bf3856ad364e35" };

        /// <summary>
        /// True for framework assemblies and for assemblies found in the trusted folders.
        /// </summary>
        public static bool IsAuthorized(AssemblyName assemblyName)
        {
            if (assemblyName == null || string.IsNullOrEmpty(assemblyName.Name))
                return false;

            byte[] token = assemblyName.GetPublicKeyToken();
            if (token != null && token.Length > 0)
            {
                string hex = BitConverter.ToString(token).Replace("-", string.Empty).ToLowerInvariant();
                if (Array.IndexOf(frameworkTokens, hex) >= 0)
                    return true;
            }

            // An assembly already loaded is judged by the folder it was loaded from.
            foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (AssemblyName.ReferenceMatchesDefinition(assemblyName, asm.GetName()))
                {
                    string location = GetLocation(asm);
                    if (location != null && IsTrustedFolder(Path.GetDirectoryName(location)))
                        return true;
                }
            }

            // Otherwise by the file it would be loaded from.
            foreach (string folder in TrustedFolders())
            {
                if (folder == null)
                    continue;
                if (File.Exists(Path.Combine(folder, assemblyName.Name + ".dll")) ||
                    File.Exists(Path.Combine(folder, assemblyName.Name + ".exe")))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Loads an authorized assembly. Throws FileLoadException for any other.
        /// </summary>
        public static Assembly LoadAssembly(AssemblyName assemblyName)
        {
            if (!IsAuthorized(assemblyName))
                throw new FileLoadException("The assembly is not authorized for loading.", assemblyName == null ? null : assemblyName.FullName);
            return Assembly.Load(assemblyName);
        }

        /// <summary>
        /// Turns a control type name into "type name, assembly name". A name that already names
        /// its assembly is returned as it is; otherwise the authorized loaded assemblies are
        /// searched for the type. A type that is not found comes back unchanged.
        /// </summary>
        public static string ResolveControlType(string controlTypeName)
        {
            if (string.IsNullOrEmpty(controlTypeName) || controlTypeName.IndexOf(',') >= 0)
                return controlTypeName;

            foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies())
            {
                Type type;
                try
                {
                    type = asm.GetType(controlTypeName, false);
                }
                catch (Exception)
                {
                    continue;
                }
                if (type != null && IsAuthorized(asm.GetName()))
                    return type.FullName + ", " + asm.GetName().Name;
            }
            return controlTypeName;
        }

        private static string GetLocation(Assembly asm)
        {
            try
            {
                string location = asm.Location;
                return string.IsNullOrEmpty(location) ? null : location;
            }
            catch (NotSupportedException)
            {
                // Dynamic assemblies have no location.
                return null;
            }
        }

        private static string[] TrustedFolders()
        {
            string own = GetLocation(typeof(AssemblyAuthorizer).Assembly);
            return new[]
            {
                AppDomain.CurrentDomain.BaseDirectory,
                own == null ? null : Path.GetDirectoryName(own),
            };
        }

        private static bool IsTrustedFolder(string folder)
        {
            if (folder == null)
                return false;
            string full = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar);
            foreach (string trusted in TrustedFolders())
            {
                if (trusted != null &&
                    string.Equals(Path.GetFullPath(trusted).TrimEnd(Path.DirectorySeparatorChar), full, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }
    }
}
