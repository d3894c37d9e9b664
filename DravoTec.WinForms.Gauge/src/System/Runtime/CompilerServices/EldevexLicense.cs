/*
 * Verifies signed license strings and builds license objects for licensed component types.
 * EldevexLicenseProvider.GetLicense either wraps a key saved in the LicenseContext or asks an
 * ILicenseProvider for a fresh license string. CheckLicenseSignature reads an RSA key in XML form
 * from a ResourceSet, which must first be assigned through the ResourceSet property, and passes it
 * to LicenseSignatureValidator.CheckSignature. That method decodes the Base64 inputs, holds a
 * named mutex, and checks an RSA signature over the SHA1 hash of the data, reporting failures
 * through a LicError ref parameter instead of throwing. The mutex and the CSP key container share
 * one name taken from the executing assembly, so concurrent checks wait on each other.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace System.Runtime.CompilerServices
{
    using Reflection;

    /// <summary>
    /// Defines an extension method.
    /// </summary>
    [Obfuscation(Exclude = true)]
    internal class ExtensionAttribute : Attribute
    {
    }
}

namespace SysaVo.WinForms.Internal
{
    using System.Threading;

    /// <summary>
    /// All members are static and share KeyContainerName, which names both the CSP key container
    /// and the mutex held during verification.
    /// </summary>
    internal static class LicenseSignatureValidator
    {
        /// <summary>
        /// Never assigned elsewhere in this class, so CreateNewRsa always tries the per-user key
        /// store first.
        /// </summary>
        private static bool UseMachineKeyStore = false;

        private static string m_keyContainerName;

        public static string KeyContainerName
        {
            get
            {
                // Filled in on the first read: for an executing assembly named Gauge the name is
                // "License.Gauge". A value set through the setter replaces it, and setting null
                // makes the next read compute it again.
                if (m_keyContainerName == null)
                {
                    m_keyContainerName = "License." + Assembly.GetExecutingAssembly().GetName().Name;
                }
                return m_keyContainerName;
            }
            set { m_keyContainerName = value; }
        }

        /// <summary>
        /// Creates an RSACryptoServiceProvider instance, using the machine store if UseMachineKeyStore is true.
        /// </summary>
        /// <returns>
        /// The new RSACryptoServiceProvider instance.
        /// </returns>
        private static RSACryptoServiceProvider CreateNewRsa()
        {
            RSACryptoServiceProvider rsa;
            CspParameters cspParameters;
            CspProviderFlags flags;

            cspParameters = new CspParameters();
            cspParameters.KeyContainerName = KeyContainerName;

            // NoPrompt stops the CSP from showing any UI when it opens the container.
            flags = CspProviderFlags.NoPrompt;
            cspParameters.Flags = UseMachineKeyStore ? (CspProviderFlags.UseMachineKeyStore | flags) : flags;
            try
            {
                rsa = new RSACryptoServiceProvider(cspParameters);
            }
            catch
            {
                try
                {
                    // Retries in the other store: CspProviderFlags value 1 is UseMachineKeyStore,
                    // so a failed user-store attempt retries in the machine store and a failed
                    // machine-store attempt retries in the user store. If that also fails, a
                    // provider with no container parameters is created.
                    cspParameters.Flags = (CspProviderFlags)(UseMachineKeyStore ? (int)flags : (1 | (int)flags));
                    rsa = new RSACryptoServiceProvider(cspParameters);
                }
                catch
                {
                    rsa = new RSACryptoServiceProvider();
                }
            }

            try
            {
                // Keeps the key later loaded by FromXmlString out of the named container. A
                // failure here is ignored, and the instance is still returned.
                rsa.PersistKeyInCsp = false;
            }
            catch { }

            return rsa;
        }

        /// <summary>
        /// Create the RSACryptoServiceProvider instance with the given XML string.
        /// </summary>
        /// <param name="keyXml"></param>
        /// <returns></returns>
        private static RSACryptoServiceProvider RSAFromXml(string keyXml)
        {
            // FromXmlString throws on malformed XML or a null string, and the private
            // CheckSignature turns that into LicError.InvalidRsa.
            RSACryptoServiceProvider rsa = CreateNewRsa();
            rsa.FromXmlString(keyXml);
            return rsa;
        }

        #region Verifying hashes and public keys

        /// <summary>
        /// Both strings must be Base64. A decoding failure, including a null string, sets
        /// InvalidBase64 and returns false before any mutex or crypto object is created. licError
        /// is written only on failure, so callers should set it before the call.
        /// </summary>
        public static bool CheckSignature(string keyXml, string dataString, string signatureString, ref LicError licError)
        {
            byte[] data;
            byte[] signature;
            try
            {
                data = Convert.FromBase64String(dataString);
                signature = Convert.FromBase64String(signatureString);
            }
            catch
            {
                licError = LicError.InvalidBase64;
                return false;
            }

            // A mutex failure is only traced. Verification still runs without the lock, and
            // ReleaseMutex accepts the null.
            Mutex mutex = null;
            try
            {
                mutex = CreateMutex();
            }
            catch (Exception e)
            {
                TraceException(TraceEventType.Warning, e, "Cannot create RSA mutext");
            }

            bool result = CheckSignature(keyXml, data, signature, ref licError);

            // The private overload catches the exceptions it expects, so this release runs after
            // it returns.
            ReleaseMutex(mutex);

            return result;
        }

        /// <summary>
        /// Verifies the signature of the SHA1 hash of the data with the given RSA key
        /// </summary>
        /// <param name="keyXml"></param>
        /// <param name="data"></param>
        /// <param name="signature"></param>
        /// <returns>Bool implying success</returns>
        private static bool CheckSignature(string keyXml, byte[] data, byte[] signature, ref LicError licError)
        {
            // Maps failures to errors: SHA1 provider creation gives InvalidSha, key import gives
            // InvalidRsa, a false VerifyHash gives InvalidSign, and a throwing hash or verify
            // gives InvalidXSign. Only a true VerifyHash result makes the method return true.
            SHA1CryptoServiceProvider sha;
            try
            {
                sha = new SHA1CryptoServiceProvider();
            }
            catch(Exception e)
            {
                licError = LicError.InvalidSha;
                TraceException(TraceEventType.Error, e, "Cannot create SH1 provider");
                return false;
            }

            RSACryptoServiceProvider rsaObject = null;
            try
            {
                // If this fails, rsaObject stays null, the verify block is skipped and result
                // stays false, but the SHA provider below is still cleared.
                rsaObject = RSAFromXml(keyXml);
            }
            catch(Exception e)
            {
                licError = LicError.InvalidRsa;
                TraceException(TraceEventType.Error, e, "Cannot create RSA provider");
            }

            bool result = false;
            if (rsaObject != null)
            {
                try
                {
                    byte[] _hash = sha.ComputeHash(data);
                    // The signature is checked against the 20-byte SHA1 hash of the decoded data,
                    // so the data bytes themselves are never compared directly.
                    bool check = rsaObject.VerifyHash(_hash, null, signature);
                    if (check)
                    {
                        result = true;
                    }
                    else
                    {
                        licError = LicError.InvalidSign;
                    }
                }
                catch (Exception e)
                {
                    TraceException(TraceEventType.Error, e, " Cannot verify hash");
                    licError = LicError.InvalidXSign;
                }
                finally
                {
                    try
                    {
                        // Runs in finally, so the RSA provider is cleared whether verification
                        // returned true, returned false or threw.
                        rsaObject.Clear();
                    }
                    catch (Exception e)
                    {
                        TraceException(TraceEventType.Error, e, "Cannot clear RSA provider");
                    }
                }
            }

            try
            {
                sha.Clear();
            }
            catch (Exception e)
            {
                TraceException(TraceEventType.Error, e, "Cannot clear SHA provider");
            }

            return result;
        }

        private static Mutex CreateMutex()
        {
            // Named after KeyContainerName, so every check in any process whose executing assembly
            // has the same name waits on the same system mutex. It is created without ownership,
            // and WaitOne then acquires it, blocking with no timeout.
            Mutex mutex = new Mutex(false, KeyContainerName);
            try
            {
                mutex.WaitOne();
            }
            catch (Exception e)
            {
                TraceException(TraceEventType.Warning, e, "Cannot wait on RSA mutext");
            }
            // If the wait threw, the mutex is still returned so that ReleaseMutex can handle it.
            return mutex;
        }

        private static void ReleaseMutex(Mutex mutex)
        {
            if (mutex != null)
            {
                try
                {
                    // ReleaseMutex must run on the thread that waited in CreateMutex. The
                    // synchronous call order in the public CheckSignature keeps that true.
                    mutex.ReleaseMutex();
                    mutex.Close();
                }
                catch(Exception e)
                {
                    TraceException(TraceEventType.Error, e, "Cannot release RSA mutext");
                }
            }
        }

        private static void TraceException(TraceEventType eventType, Exception e, string message)
        {
            // Every trace message gets the same prefix, so all license verification messages share
            // one recognizable start.
            TraceManager.TraceEvent(eventType, e, "License verification. " + message);
        }

        #endregion
    }
}

namespace SysaVo.WinForms.Internal
{
    using Microsoft.Win32;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Globalization;
    using System.Resources;
    using System.Xml.Schema;

    /// <summary>
    /// Decides how a license for a component type is obtained and whether its signature is valid.
    /// UseJavaKey chooses which key resource CheckLicenseSignature loads.
    /// </summary>
    internal static class EldevexLicenseProvider
    {
        internal static bool UseJavaKey = false;
        private const bool USE_JAVA_KEY = false;

        private static ResourceSet m_resSetGlobal;

        /// <summary>
        /// returns PublicKeyToken as a hex string
        /// if no strongly typed name is associated then null will be returned
        /// </summary>
        /// <param name="assembly"></param>
        /// <returns></returns>
        internal static string GetPublicKeyAsString(Assembly assembly)
        {
            // Returns null for a null assembly or when GetPublicKeyToken returns null. Otherwise
            // it returns two lowercase hex digits per token byte, so an 8-byte token gives 16
            // characters.
            if (assembly == null)
            {
                return null;
            }

            try
            {
                byte[] keyToken;
                AssemblyName name;

                name = assembly.GetName();
                keyToken = name.GetPublicKeyToken();
                if (keyToken == null)
                {
                    return null;
                }

                StringBuilder publicTokenStr = new StringBuilder(keyToken.Length);
                for (int i = 0; i < keyToken.Length; i++)
                {
                    // The "x2" format with the invariant culture keeps each byte at exactly two
                    // digits, for example 0x0A becomes "0a".
                    publicTokenStr.Append(keyToken[i].ToString("x2", CultureInfo.InvariantCulture));
                }

                string result = publicTokenStr.ToString();
                return result;
            }
            catch (System.Security.SecurityException)
            {
                // Used when reading the name throws a SecurityException: the token is cut out of
                // FullName instead. For "Lib, Culture=neutral, PublicKeyToken=0123456789abcdef"
                // the text after "PublicKeyToken=" up to the next comma or the end is returned.
                // "PublicKeyToken=null" yields the string "null", not a null reference.
                string fullName = assembly.FullName;
                int start = fullName.IndexOf("PublicKeyToken=");
                if (start == -1)
                {
                    return null;
                }

                start += "PublicKeyToken=".Length;
                int end = fullName.IndexOf(',', start);
                if (end == -1)
                {
                    end = fullName.Length;
                }

                return fullName.Substring(start, end - start);
            }
        }

        /// <summary>
        /// Walks the current call stack to find out who constructs type. Returns true when the
        /// first frame whose token is not one of the two skipped tokens belongs to an assembly
        /// whose token equals licensedKeyToken, or belongs to type's own assembly.
        /// </summary>
        internal static bool GetPublicKeyFromCtorInStack(Type type, string licensedKeyToken)
        {
            // find type constructor call and top-level application call in stack
            string applicationPublicKey;
            string applicationPublicKeyV1;
            Assembly applicationAssembly;

            applicationAssembly = null;

            int i;
            int frameCount;
            StackTrace stackTrace;
            StackFrame frame;
            MethodBase method;

            stackTrace = new StackTrace();
            // Searches from the top of the stack. The first constructor declared by type sets
            // applicationAssembly, and if no such frame exists the method returns false.
            for (i = 0, frameCount = stackTrace.FrameCount; i < frameCount; i++)
            {
                frame = stackTrace.GetFrame(i);
                method = frame.GetMethod();

                if (method.DeclaringType.Equals(type) && method.IsConstructor)
                {
                    applicationAssembly = method.DeclaringType.Assembly;
                    break;
                }
            }

            if (applicationAssembly == null)
            {
                return false;
            }

            // get caller after license person construcctor
            Assembly callerAssembly = null;
            // Steps past the constructor frame, then past further frames from type's assembly, so
            // that i stops on the first frame from another assembly.
            i++;
			for (; i < frameCount; i++)
            {
                frame = stackTrace.GetFrame(i);
                method = frame.GetMethod();

                Assembly candidate;
                candidate = method.DeclaringType.Assembly;
                if (candidate != applicationAssembly)
                {
                    callerAssembly = candidate;
                    break;
                }
            }

            if (callerAssembly == null) // never occurs
            {
                return false;
            }

            applicationPublicKey = "b77a5c561934e089"; 
            applicationPublicKeyV1 = "b03f5f7f11d50a3a";

            string callerKeyAsString = null;
			// Continues from that frame and skips assemblies whose token matches either fixed
			// value. The first assembly that doesn't match, or the last frame if every frame
			// matches, is the one compared below.
			for (; i < frameCount; i++)
            {
                StackFrame frame2 = stackTrace.GetFrame(i);
                callerAssembly = frame2.GetMethod().DeclaringType.Assembly;

                callerKeyAsString = GetPublicKeyAsString(callerAssembly);
                if (callerKeyAsString != applicationPublicKey && callerKeyAsString != applicationPublicKeyV1)
                {
                    // we found the user, everything else above is .NET Framework
                    break;
                }
            }

            // The comparison is an exact string match, so licensedKeyToken must be in the same
            // lowercase hex form that GetPublicKeyAsString returns.
            return (licensedKeyToken == callerKeyAsString) || (callerAssembly == applicationAssembly);
        }

        /// <summary>
        /// At runtime, when context holds a saved key, that key is wrapped without asking the
        /// provider. Otherwise (design time, a null context, no entry assembly, or no saved key)
        /// the provider is asked for a fresh string.
        /// </summary>
        public static EldevexLicense GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions, ILicenseProvider provider)
        {
            bool isDesignMode = true;
            LicenseUsageMode usageMode = LicenseUsageMode.Runtime;
            if (context != null)
            {
                usageMode = context.UsageMode;
            }

            // A null context counts as runtime.
            isDesignMode = usageMode == LicenseUsageMode.Designtime;

            string licenseKey = null;
            if (!isDesignMode)
            {
                // In the runtime, we should check parent licenses
                if (context != null)
                {
                    // when entry assembly is null, we are in static constructor - no need to check license in DesignTime
                    Assembly assembly = Assembly.GetEntryAssembly();
                    // With no entry assembly, licenseKey stays null, which sends this call down
                    // the provider path below.
                    if (assembly != null)
                    {
                        licenseKey = context.GetSavedLicenseKey(type, null);
                    }
                }

                if (licenseKey == null)
                {
                    isDesignMode = true;
                }
            }
            else
            {
                // In the design time, always create new License
                licenseKey = null;
            }

            if (isDesignMode)
            {
                LicError licError = LicError.None;
                // The provider may set licError, and that value is passed into the license. A null
                // string skips to the exception-or-null ending.
                licenseKey = provider.GetLicenseString(type, ref licError);
                if (licenseKey != null)
                {
                    EldevexLicense license = new EldevexLicense(type, licenseKey, true, licError);

                    if (license.HasCaller)
                    {
                        license.ClearLicenseString();
                    }

                    // At runtime, a license with the Local flag is dropped when
                    // GetPublicKeyFromCtorInStack returns true for the fixed token. This leads to
                    // the same exception or null as a missing string.
                    if (usageMode == LicenseUsageMode.Runtime &&
                        (license.Flags & LicFlag.Local) != 0 &&
                        GetPublicKeyFromCtorInStack(type, "a1878e2052c08dce"))
                    {
                        license = null;
                        licenseKey = null;
                        licError = LicError.InvalidNoKey;
                    }

                    if (license != null)
                    {
                        if (usageMode == LicenseUsageMode.Designtime)
                        {
                            if ((license.Flags & LicFlag.RunTimeOnly) != 0)
                            {
                                license.ErrorFlags |= LicError.RunTimeOnly;
                            }

                            if (context != null)
                            {
                                // Saving the key in context lets a later runtime call that gets
                                // this saved key take the saved-key branch above.
                                context.SetSavedLicenseKey(type, licenseKey);

                                // if the designer host is available (in DesignTime), show the license agreement dialog
                                if (context.GetService(typeof(IDesignerHost)) != null)
                                {
                                    license.ShowSubscriptionUIIfNeeded();
                                }
                            }
                        }
                        return license;
                    }
                }

                // When allowExceptions is true, a LicenseException names the mode and the type,
                // for example "Couldn't get Design Time license for A.B.Gauge". When it is false,
                // null is returned.
                if (allowExceptions)
                {
                    string usageModeStr;
                    switch (usageMode)
                    {
                        case LicenseUsageMode.Designtime:
                            usageModeStr = "Design Time";
                            break;
                        default:
                            usageModeStr = "Run Time";
                            break;
                    }

                    throw new LicenseException(type, instance, "Couldn't get " + usageModeStr + " license for " + type.FullName);
                }

                return null;
            }

            // On the saved-key path, false and LicError.None are passed, whereas the fresh-string
            // path passes true and the provider's error.
            return new EldevexLicense(type, licenseKey, false, LicError.None);
        }

        /// <summary>
        /// Unlike the context overload, this always builds a license, even when the provider
        /// returns a null string, and it throws no LicenseException of its own.
        /// </summary>
        public static EldevexLicense GetLicense(ILicenseProvider provider, Type type)
        {
            LicError err = LicError.None;
            string licenseString = provider.GetLicenseString(type, ref err);
            EldevexLicense license = new EldevexLicense(type, licenseString, true, err);
            return license;
        }

        #region Resources

        /// <summary>
        /// Write-only. LoadGlobalResource returns null for every name until a set has been
        /// assigned.
        /// </summary>
        public static ResourceSet ResourceSet
        {
            set { m_resSetGlobal = value; }
        }

        public static object LoadGlobalResource(string sName)
        {
            if (m_resSetGlobal == null)
            {
                return null;
            }

            return m_resSetGlobal.GetObject(sName);
        }

        /// <summary>
        /// With exactly one EldevexLicenseAttribute, the key is
        /// Namespace.ResourceName.resourceName; for example, namespace "A.B", ResourceName "Gauge"
        /// and "License.xml" give "A.B.Gauge.License.xml". Otherwise the key is
        /// FullName.resourceName, and a null type uses resourceName as is.
        /// </summary>
        public static string GetTypeResource(Type type, string resourceName)
        {
            string s;
            if (type != null)
            {
                object[] attrs = type.GetCustomAttributes(typeof(EldevexLicenseAttribute), true);
                if (attrs != null && attrs.Length == 1)
                {
                    EldevexLicenseAttribute eldevexLicenseAttr = (EldevexLicenseAttribute)attrs[0];
                    s = type.Namespace + "." + eldevexLicenseAttr.ResourceName + "." + resourceName;
                }
                else
                {
                    s = type.FullName + "." + resourceName;
                }
            }
            else
            {
                s = resourceName;
            }

            // A missing name gives null, but a resource that is not a string makes this cast throw
            // InvalidCastException.
            string sout = (string)LoadGlobalResource(s);
            return sout;
        }

        #endregion

        /// <summary>
        /// Checks licenseHash as a signature over licenseKey with the type's License.xml or
        /// LicenseJava.xml key. Only after an InvalidSign failure does it restore the caller's
        /// error value, set isAlternate and retry with the global SysaVo.AlternateLicense.xml key.
        /// A missing key resource leads to InvalidRsa, which does not trigger the retry.
        /// </summary>
        internal static bool CheckLicenseSignature(Type type, string licenseKey, string licenseHash, out bool isAlternate, ref LicError licError)
        {
            isAlternate = false;
            LicError error = licError;
            bool result = false;
            try
            {
                var key = GetTypeResource(type, UseJavaKey ? "LicenseJava.xml" : "License.xml");
                result = LicenseSignatureValidator.CheckSignature(key, licenseKey, licenseHash, ref licError);
                if (!result && licError == LicError.InvalidSign)
                {
                    licError = error;
                    isAlternate = true;
                    result = LicenseSignatureValidator.CheckSignature(GetTypeResource(null, "SysaVo.AlternateLicense.xml"), licenseKey, licenseHash, ref licError);
                }
            }
            catch (System.Security.SecurityException se)
            {
                // Only security exceptions are caught here. result keeps the value it had when the
                // exception was thrown, which is false unless the exception came after a
                // successful check.
                licError = LicError.InvalidXSign;
                TraceManager.TraceEvent(TraceEventType.Error, se, "A security exception occurred while trying to validate the license for {0}", type);
            }

            return result;
        }
    }
}
