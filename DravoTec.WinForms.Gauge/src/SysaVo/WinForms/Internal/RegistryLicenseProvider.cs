/*
 * Supplies one cached license for every request, reading the license string from the registry. The
 * first GetLicense call builds the license under a double-checked lock via
 * EldevexLicenseProvider.GetLicense, passing itself as the provider. Later calls save the key into
 * the context at design time, or restart local nagging when the machine check failed. Every call
 * re-checks the caller identity on the shared instance, and Invalidate drops the cache so the next
 * call rebuilds it.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.IO;
using System.Security;
using System.Text;

namespace SysaVo.WinForms.Internal
{
    internal sealed class RegistryLicenseProvider : LicenseProvider, ILicenseProvider
    {
        // Methods
        internal static volatile EldevexLicense m_lic;
        private static object m_mutex = new object();

        public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
        {
            if (m_lic == null)
            {
                lock (m_mutex)
                {
                    if (m_lic == null)
                    {
                        m_lic = EldevexLicenseProvider.GetLicense(context, type, instance, allowExceptions, this);
                    }
                }
            }
            else if ((context != null) && (context.UsageMode == LicenseUsageMode.Designtime))
            {
                // At design time the cached key is saved into the context, so it can be embedded.
                context.SetSavedLicenseKey(type, m_lic.LicenseKey);
            }
            else if ((m_lic.Flags & LicFlag.LocalFailed) != LicFlag.None)
            {
                // A failed local check forces nagging on a clone, and the clone replaces the
                // cached instance.
                m_lic.Flags |= LicFlag.NagLocal;
                m_lic = m_lic.ShowLocalUI(true, false);
            }
            // InvalidCaller is only ever added, so it builds up on the shared instance across
            // callers.
            m_lic.CheckCallerIdentity(type);
            return m_lic;
        }

        public void Invalidate()
        {
            lock (m_mutex)
            {
                m_lic = null;
            }
        }

        /// <summary>
        /// Skips the header up to the first empty line, then joins the following lines with CRLF
        /// until a blank line or the end. This rebuilds the key-CRLF-hash form that
        /// SplitLicenceString expects. A file without an empty line, or with empty content, yields
        /// null.
        /// </summary>
        private static string ReadLicenseFile(string filePath)
        {
            if (!File.Exists(filePath))
            {
                return null;
            }

            StreamReader reader = null;
            string s = null;
            try
            {
                reader = File.OpenText(filePath);
                while ((s = reader.ReadLine()).Length != 0)
                {
                }
                StringBuilder builder = new StringBuilder();
                builder.Append(reader.ReadLine());
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    if (line.Length == 0)
                    {
                        break;
                    }
                    builder.Append("\r\n");
                    builder.Append(line);
                }
                s = builder.ToString();
            }
            catch
            {
            }
            finally
            {
                if (reader != null)
                {
                    reader.Close();
                }
            }

            return string.IsNullOrEmpty(s) ? null : s;
        }

        /// <summary>
        /// The registry key is Licenses\ plus the type's "License.txt" resource under
        /// HKEY_CLASSES_ROOT, and its default value is the license string. Failures map to codes: a
        /// SecurityException gives InvalidKeySec, any other open failure InvalidKeyUnk, a missing
        /// key InvalidNoKey, a missing value InvalidNoValue, and any other read failure
        /// InvalidValueUnk.
        /// </summary>
        string ILicenseProvider.GetLicenseString(Type type, ref LicError licError)
        {
            string licenseString = EldevexLicenseProvider.GetTypeResource(type, "License.txt");
            string keyName = @"Licenses\" + licenseString;

            RegistryKey key = null;

            try
            {
                key = Registry.ClassesRoot.OpenSubKey(keyName);
            }
            catch (Exception ex)
            {
                if (ex is SecurityException)
                {
                    licError = LicError.InvalidKeySec;
                }
                else
                {
                    licError = LicError.InvalidKeyUnk;
                }
                return null;
            }

            if ((key == null) && (type != null))
            {
                licError = LicError.InvalidNoKey;
                return null;
            }
            try
            {
                string s = (string)key.GetValue(null);
                key.Close();
                if (s == null)
                {
                    licError = LicError.InvalidNoValue;
                }
                return s;
            }
            catch
            {
                licError = LicError.InvalidValueUnk;
            }

            return null;
        }
    }
}
