/*
 * Parses and checks a license string made of a base64 payload and a signature part separated by
 * CRLF, and exposes the result as flags, error flags, expiry, nag and watermark state. A
 * constructor or ReadString stores the string and calls ProcessLicense. ProcessLicense decodes the
 * payload field by field as the flags read first dictate, optionally compares stored machine data
 * via MACInfo.Check, applies the nag, watermark and expiry rules in CheckLicense, and then
 * verifies the signature through EldevexLicenseProvider. The error flags carry the outcome, and
 * IsValid holds only when they are None. The nag acknowledgement and nag counter are static and
 * shared by all instances.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;

using Microsoft.Win32;

namespace SysaVo.WinForms.Internal
{
    internal sealed class EldevexLicense : License, ILicense
    {
        // Methods
        internal const string EldevexPublicKeyToken = "a1878e2052c08dce";
        /// <summary>
        /// Type the license belongs to; it is passed on to the signature check.
        /// </summary>
        private Type m_type;
        private string m_licenseString;
        /// <summary>
        /// Bits read from the payload plus the bits this class adds while it runs: Valid,
        /// ShowWatermark, NagLocal, LocalFailed, MACInfoIsLocal and RunTimeOnly.
        /// </summary>
        private LicFlag m_flags;
        /// <summary>
        /// Outcome of processing; None is the only value that IsValid accepts.
        /// </summary>
        private LicError m_errorFlags;
        private string m_nagMessage;
        private WatermarkFlags m_watermarkFlags;
        private DateTime m_activationDate;
        private int m_serialNumber;
        /// <summary>
        /// Starts at 30 in the constructor, but ProcessLicense resets it to 0 when the payload has
        /// no Expires flag.
        /// </summary>
        private int m_daysBeforeExpiration;
        /// <summary>
        /// Zero or less disables nagging in IsNagging; -1 also makes IsRunningLocal return false.
        /// </summary>
        private int m_daysBeforeNag;
        private char m_productType;
        private char m_productSubType;
        /// <summary>
        /// Static and never reset; ShouldNagLocalAgain advances it only while the local violation
        /// is acknowledged.
        /// </summary>
        private static int m_nagCount;
        /// <summary>
        /// Static acknowledgement shared by every license instance, exposed through
        /// LocalViolationAcknowledgedByUser.
        /// </summary>
        private static bool g_nagLocalAcknowledged;
        private string m_messageBeforeNag;
        private string m_messageAfterNag;
        /// <summary>
        /// Once true, later ProcessLicense calls skip MACInfo.Check; Clone copies the value.
        /// </summary>
        private bool m_macInfoChecked;
        private string m_serialNumberHeader;
        /// <summary>
        /// Semicolon-separated key=value pairs that GetExtraValue reads.
        /// </summary>
        private string m_extra;
        private string m_macInfo;
        private string m_caller;
        private string m_callerApp;
        /// <summary>
        /// Width of both the padded serial and the mask in BuildSerial, which appends 2 × 6 = 12
        /// characters after the header.
        /// </summary>
        private const int SerialNumberDigitsCount = 6;
        /// <summary>
        /// Key under HKEY_CURRENT_USER that holds the LastReminder date used by
        /// ShowSubscriptionUIIfNeeded.
        /// </summary>
        private const string SubscriptionRegistryKeyName = @"Software\SysaVo, Inc.\Subscription";

        /// <summary>
        /// Defaults come from the single-argument constructor first. The passed error is ORed in
        /// before processing, but ProcessLicense later assigns m_errorFlags outright on a missing
        /// delimiter, an init error or a successful decode. So the passed error survives only when
        /// decoding stops earlier, on a null string or bad base64.
        /// </summary>
        public EldevexLicense(Type type, string licenseString, bool checkMac, LicError licError)
            : this(type)
        {
            m_licenseString = licenseString;
            if (licError != LicError.None)
            {
                m_errorFlags |= licError;
            }
            ProcessLicense(checkMac);
        }

        public EldevexLicense(Type type)
        {
            m_type = type;
            // NotChecked keeps IsValid false until a license string has been processed.
            m_errorFlags = LicError.NotChecked;
            m_daysBeforeExpiration = 30;
            m_productType = 'T';
            m_productSubType = 'T';
            m_watermarkFlags = WatermarkFlags.Always;
            m_serialNumberHeader = string.Empty;
        }

        /// <summary>
        /// Lines up to the first empty line are skipped as a header, and the rest of the stream
        /// becomes the license string. If the stream ends before an empty line, ReadLine returns
        /// null and the resulting exception is swallowed. In that case ReadString is never called
        /// and the license stays unprocessed.
        /// </summary>
        public void ReadStream(Stream stream)
        {
            StreamReader reader = new StreamReader(stream);
            bool state = false;
            try
            {
                string line;
                while ((line = reader.ReadLine()).Length != 0)
                {
                }
                state = true;
            }
            catch
            {
            }
            if (state)
            {
                ReadString(reader.ReadToEnd());
            }
            reader.Close();
        }

        public void ReadString(string s)
        {
            m_licenseString = s;
            ProcessLicense(false);
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
        public override void Dispose()
        {
        }

        /// <summary>
        /// The key is everything before the first CRLF and the hash is everything after it. For
        /// example, "AAAA\r\nsig" gives key "AAAA" and hash "sig", while text without a CRLF gives
        /// the whole text as key and a null hash.
        /// </summary>
        private static void SplitLicenceString(string licenseString, out string licenseKey, out string licenseHash)
        {
            var licenseHashIndex = licenseString.IndexOf("\r\n");
            licenseKey = licenseHashIndex >= 0 ? licenseString.Substring(0, licenseHashIndex) : licenseString;
            licenseHash = licenseHashIndex >= 0 ? licenseString.Substring(licenseHashIndex + 2) : null;
        }

        private void ProcessLicense(bool checkMac)
        {
            // Clears the derived values so that reprocessing does not keep caller or machine data
            // from an earlier string.
            m_macInfo = null;
            m_callerApp = m_caller = null;
            // NotFound is set up front and stays if the string is null or is not valid base64.
            m_errorFlags |= LicError.NotFound;
            if (m_licenseString == null)
            {
                return;
            }

            string licenseHash;
            string licenseKey;
            SplitLicenceString(m_licenseString, out licenseKey, out licenseHash);

            if (licenseHash == null)
            {
                // Assignment rather than OR, so InvalidDelim becomes the only error.
                m_errorFlags = LicError.InvalidDelim;
                return;
            }

            byte[] bytes;
            try
            {
                bytes = Convert.FromBase64String(licenseKey);
            }
            catch
            {
                return;
            }
            // Payload layout: a leading Int32 that is ignored, then the flags, then optional
            // fields in a fixed order, each present only when its flag bit is set. The reads must
            // stay in this order because BinaryReader has no field markers. Fields that are
            // discarded (CPU, Code, nInstall, ExtraSerial, GUID, InstallError) are still read so
            // that the fields after them line up.
            MemoryStream stream = new MemoryStream(bytes, 0, bytes.Length, false);
            BinaryReader reader = new BinaryReader(stream);
            reader.ReadInt32();
            // ORed in, so bits already set on this instance remain.
            m_flags |= (LicFlag)reader.ReadInt32();
            // With InitError the payload holds an error code instead of fields; it replaces the
            // error flags and Valid is never set.
            if ((m_flags & LicFlag.InitError) != LicFlag.None)
            {
                m_errorFlags = (LicError)reader.ReadInt32();
                return;
            }
            if ((m_flags & LicFlag.Date) != LicFlag.None)
            {
                // The OLE automation date is cut to midnight and marked UTC, so the comparisons
                // with DateTime.UtcNow.Date work in whole days.
                m_activationDate = DateTime.FromOADate(reader.ReadDouble()).Date;
                m_activationDate = DateTime.SpecifyKind(m_activationDate, DateTimeKind.Utc);
            }
            if ((m_flags & LicFlag.Serial) != LicFlag.None)
            {
                m_serialNumber = reader.ReadInt32();
            }
            if ((m_flags & LicFlag.Expires) != LicFlag.None)
            {
                m_daysBeforeExpiration = reader.ReadInt32();
            }
            else
            {
                m_daysBeforeExpiration = 0;
            }
            if ((m_flags & LicFlag.CPU) != LicFlag.None)
            {
                reader.ReadInt32();
            }
            if ((m_flags & LicFlag.Header) != LicFlag.None)
            {
                m_serialNumberHeader = reader.ReadString();
            }
            if ((m_flags & LicFlag.Code) != LicFlag.None)
            {
                reader.ReadString();
            }
            if ((m_flags & LicFlag.Extra) != LicFlag.None)
            {
                m_extra = reader.ReadString();
            }
            if ((m_flags & LicFlag.nInstall) != LicFlag.None)
            {
                reader.ReadInt32();
            }
            if ((m_flags & LicFlag.ProdType) != LicFlag.None)
            {
                string s = reader.ReadString();
                // Only the first character is kept; a null or empty string keeps the default 'T'.
                if ((s != null) && (s.Length > 0))
                {
                    m_productType = s[0];
                }
            }
            if ((m_flags & LicFlag.NagDays) != LicFlag.None)
            {
                m_daysBeforeNag = reader.ReadInt32();
            }
            else
            {
                m_daysBeforeNag = 0;
            }
            if ((m_flags & LicFlag.ExtraSerial) != LicFlag.None)
            {
                reader.ReadString();
                reader.ReadInt32();
            }
            if ((m_flags & LicFlag.GUID) != LicFlag.None)
            {
                reader.ReadString();
            }
            if ((m_flags & LicFlag.ProdSubType) != LicFlag.None)
            {
                string str3 = reader.ReadString();
                if ((str3 != null) && (str3.Length > 0))
                {
                    m_productSubType = str3[0];
                }
            }
            if ((m_flags & LicFlag.MACInfo) != LicFlag.None)
            {
                m_macInfo = reader.ReadString();
            }
            if ((m_flags & LicFlag.InstallError) != LicFlag.None)
            {
                reader.ReadString();
            }
            if ((m_flags & LicFlag.Watermark) != LicFlag.None)
            {
                m_watermarkFlags = (WatermarkFlags)reader.ReadInt32();
            }
            else
            {
                // Without a Watermark field the value is None, replacing the constructor's Always;
                // CheckLicense then clears ShowWatermark.
                m_watermarkFlags = WatermarkFlags.None;
            }
            if ((m_flags & LicFlag.BeforeNagMsg) != LicFlag.None)
            {
                m_messageBeforeNag = reader.ReadString();
            }
            if ((m_flags & LicFlag.AfterNagMsg) != LicFlag.None)
            {
                m_messageAfterNag = reader.ReadString();
            }
            // Decoding finished: errors are cleared and Valid and ShowWatermark are set, and
            // CheckLicense may clear them again.
            m_errorFlags = LicError.None;
            m_flags = (m_flags | LicFlag.Valid | LicFlag.ShowWatermark);
            reader.Close();
            stream.Close();
            // The machine check runs when the caller asks for it or the license is Local. A failed
            // check on a Local license without checkMac only marks LocalFailed and NagLocal and
            // processing continues. Any other failure adds MacInfo and returns, skipping
            // CheckLicense and the signature. A Local license with no machine data is treated as a
            // tolerated failure.
            if (checkMac || ((m_flags & LicFlag.Local) != LicFlag.None))
            {
                if (m_macInfo != null)
                {
                    if (!m_macInfoChecked && !MACInfo.Check(m_flags, m_macInfo, ref m_errorFlags))
                    {
                        if (((m_flags & LicFlag.Local) != LicFlag.None) && !checkMac)
                        {
                            m_flags |= LicFlag.LocalFailed | LicFlag.NagLocal;
                        }
                        else
                        {
                            m_errorFlags |= LicError.MacInfo;
                            return;
                        }
                    }
                    m_macInfoChecked = true;
                }
                else if ((m_flags & LicFlag.Local) != LicFlag.None)
                {
                    m_flags |= LicFlag.LocalFailed | LicFlag.NagLocal;
                }
            }
            // A caller or callerApp entry in the extra data marks the license RunTimeOnly;
            // CheckCallerIdentity enforces these entries later.
            m_caller = GetExtraValue("caller");
            m_callerApp = GetExtraValue("callerApp");
            if (!string.IsNullOrEmpty(m_caller) || !string.IsNullOrEmpty(m_callerApp))
            {
                m_flags |= LicFlag.RunTimeOnly;
            }
            // When CheckLicense fails, LicenseKey returns null from then on, but the signature
            // check below still runs.
            if (!CheckLicense())
            {
                m_licenseString = null;
            }
            // Runs synchronously on this thread; for a subscription it can shorten the expiry and
            // set Expired.
            CheckLicenseSignature(new string[] { licenseKey, licenseHash });
        }

        /// <summary>
        /// Runs the same check as CheckLicenseSignature on a thread-pool thread, packing the two
        /// parts into the array that method expects.
        /// </summary>
        private void CheckLicenseSignatureAsynchronously(string licenseKey, string licenseHash)
        {
            WaitCallback callback = CheckLicenseSignature;
            string[] licenseParams = { licenseKey, licenseHash };
            ThreadPool.QueueUserWorkItem(callback, licenseParams);
        }

        /// <summary>
        /// Expects a string array holding the key and then the hash. For a valid subscription
        /// signature the expiry is capped at 60 days: 0 becomes 60, 90 becomes 60 and 45 stays 45.
        /// Date and Expires are forced on and the type resets to 'T', which makes IsSubscription
        /// false afterwards. CheckExpiration then tests the current date against the new window.
        /// </summary>
        private void CheckLicenseSignature(object param)
        {
            string[] licenseParams = (string[])param;
            bool isSubscription;
            if (EldevexLicenseProvider.CheckLicenseSignature(m_type, licenseParams[0], licenseParams[1], out isSubscription, ref m_errorFlags))
            {
                if (isSubscription)
                {
                    m_daysBeforeExpiration = m_daysBeforeExpiration == 0 ? 60 : Math.Min(60, m_daysBeforeExpiration);
                    m_flags |= LicFlag.Date | LicFlag.Expires;
                    m_productType = 'T';
                    IsAlternate = true;
                    CheckExpiration();
                }
            }
        }

        /// <summary>
        /// Requires Valid and clears it while the rules run, restoring it only if every rule
        /// passes, so a second call after a failure returns false at once. When nagging, the
        /// after-nag message replaces the before-nag one, even when it is null. ShowWatermark
        /// survives only if the watermark flags include the bit for the current phase. For example,
        /// flags of AfterNag alone while not nagging clear it.
        /// </summary>
        internal bool CheckLicense()
        {
            if ((m_flags & LicFlag.Valid) == LicFlag.None)
            {
                return false;
            }

            m_flags &= ~LicFlag.Valid;

            bool nag = IsNagging;
            if ((m_flags & LicFlag.BeforeNagMsg) != LicFlag.None)
            {
                m_nagMessage = m_messageBeforeNag;
            }
            if (nag)
            {
                m_nagMessage = m_messageAfterNag;
            }
            if (nag)
            {
                if ((m_watermarkFlags & WatermarkFlags.AfterNag) == WatermarkFlags.None)
                {
                    m_flags &= ~LicFlag.ShowWatermark;
                }
            }
            else if ((m_watermarkFlags & WatermarkFlags.BeforeNag) == WatermarkFlags.None)
            {
                m_flags &= ~LicFlag.ShowWatermark;
            }

            // Expiry applies only when both Date and Expires are set; subscriptions are judged by
            // the build date, others by today's date.
            if ((m_flags & (LicFlag.Date | LicFlag.Expires)) == (LicFlag.Date | LicFlag.Expires))
            {
                bool expired = IsSubscription ? CheckSubscriptionAgainstAsseblyVersion() : CheckExpiration();
                if (expired)
                {
                    return false;
                }
            }

            // Pending local nagging replaces all errors with NagLocal and fails the check.
            if ((m_flags & LicFlag.NagLocal) != LicFlag.None)
            {
                m_errorFlags = LicError.NagLocal;
                return false;
            }

            m_flags |= LicFlag.Valid;
            m_errorFlags = LicError.None;
            return true;
        }

        /// <summary>
        /// Returns true, meaning expired, when the executing assembly is not signed with the
        /// expected key token; in that case the error flags are left untouched. Otherwise the
        /// release date is a fixed base date plus Build days plus Revision × 2 seconds. For
        /// example, Build 100 and Revision 1800 give 100 days and 1 hour after the base. The
        /// license counts as expired when that release date falls after the activation date plus
        /// the allowed days.
        /// </summary>
        private bool CheckSubscriptionAgainstAsseblyVersion()
        {
            var lic = Assembly.GetExecutingAssembly();
            if (EldevexLicenseProvider.GetPublicKeyAsString(lic) != EldevexPublicKeyToken)
            {
                return true;
            }

            var assemblyVersion = lic.GetName().Version;
            var assemblyReleaseDate = new DateTime(2000, 1, 1).AddDays(assemblyVersion.Build).AddSeconds(assemblyVersion.Revision * 2);
            var expired = assemblyReleaseDate > (m_activationDate.AddDays(m_daysBeforeExpiration));
            if (expired)
            {
                m_errorFlags = LicError.Expired;
            }
            return expired;
        }

        /// <summary>
        /// Returns true when today is outside the activation window, recording Expired.
        /// </summary>
        private bool CheckExpiration()
        {
            if (!IsWithinActivationPeriod(m_daysBeforeExpiration))
            {
                m_errorFlags = LicError.Expired;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Both ends are inclusive, on UTC dates. With activation day A and 30 days, A through A+30
        /// (31 days) pass, and any day before A fails.
        /// </summary>
        private bool IsWithinActivationPeriod(int dayCount)
        {
            var now = DateTime.UtcNow.Date;
            return (now >= m_activationDate) && (now <= m_activationDate.AddDays(dayCount));
        }

        /// <summary>
        /// Nagging starts the day after activation plus m_daysBeforeNag; for example, with 10 days
        /// it begins on A+11.
        /// </summary>
        internal bool IsNagging
        {
            get
            {
                if (m_daysBeforeNag <= 0)
                {
                    return false;
                }
                return !IsWithinActivationPeriod(m_daysBeforeNag);
            }
        }

        /// <summary>
        /// Returns true when no local check applies, that is when it is not forced and the license
        /// is not Local. Pending NagLocal returns false. Otherwise the machine data is checked with
        /// the Local bit added, and a success is cached as MACInfoIsLocal so later calls return
        /// true without querying again.
        /// </summary>
        internal bool IsRunningLocal(bool forceLocalCheck)
        {
            if (m_daysBeforeNag == -1)
            {
                return false;
            }
            if (forceLocalCheck || ((m_flags & LicFlag.Local) != LicFlag.None))
            {
                if ((m_flags & LicFlag.NagLocal) != LicFlag.None)
                {
                    return false;
                }
                if ((m_flags & LicFlag.MACInfoIsLocal) == LicFlag.None)
                {
                    LicError error = LicError.None;
                    if ((m_macInfo != null) && MACInfo.Check(m_flags | LicFlag.Local, m_macInfo, ref error))
                    {
                        m_flags |= LicFlag.MACInfoIsLocal;
                        return true;
                    }
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Shallow copy; the static nag state stays shared between the copies.
        /// </summary>
        internal EldevexLicense Clone()
        {
            return (EldevexLicense)MemberwiseClone();
        }

        /// <summary>
        /// Either starts nagging on the chosen instance, or clears only the NagLocal error bit and
        /// leaves the NagLocal flag bit as it is.
        /// </summary>
        internal EldevexLicense ShowLocalUI(bool cloneLicense, bool forceUI)
        {
            var license = cloneLicense ? Clone() : this;
            if (forceUI || license.ShouldNagLocalAgain())
            {
                license.StartLocalNagging();
            }
            else
            {
                license.m_errorFlags &= ~LicError.NagLocal;
            }
            return license;
        }

        internal bool IsLocalNagging()
        {
            return (m_errorFlags & LicError.NagLocal) != LicError.None;
        }

        /// <summary>
        /// Always true until the violation is acknowledged. After that, each call increments the
        /// shared counter and returns true only when the counter reaches a multiple of 5, which
        /// also withdraws the acknowledgement.
        /// </summary>
        internal bool ShouldNagLocalAgain()
        {
            if (!g_nagLocalAcknowledged)
            {
                return true;
            }
            if (++m_nagCount % 5 == 0)
            {
                g_nagLocalAcknowledged = false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sets the flag bit and the error bit together, so IsLocalNagging and IsValid both reflect
        /// the nag.
        /// </summary>
        internal void StartLocalNagging()
        {
            m_flags |= LicFlag.NagLocal;
            m_errorFlags |= LicError.NagLocal;
        }

        /// <summary>
        /// Clears both the NagLocal flag and the NagLocal error, undoing StartLocalNagging.
        /// </summary>
        internal void StopLocalNagging()
        {
            m_flags &= ~LicFlag.NagLocal;
            m_errorFlags &= ~LicError.NagLocal;
        }

        // Properties
        internal LicError ErrorFlags
        {
            get { return m_errorFlags; }
            set { m_errorFlags = value; }
        }

        internal LicFlag Flags
        {
            get { return m_flags; }
            set { m_flags = value; }
        }

        internal static bool LocalViolationAcknowledgedByUser
        {
            get { return g_nagLocalAcknowledged; }
            set { g_nagLocalAcknowledged = value; }
        }

        /// <summary>
        /// Any error bit fails, including NotChecked from the constructor.
        /// </summary>
        internal bool IsValid
        {
            get { return m_errorFlags == LicError.None; }
        }

        public override string LicenseKey
        {
            get { return m_licenseString; }
        }

        internal void ClearLicenseString()
        {
            m_licenseString = null;
        }

        internal char ProductType
        {
            get { return m_productType; }
        }

        internal char ProductSubType
        {
            get { return m_productSubType; }
        }

        internal bool IsAlternate { get; private set; }

        internal bool IsSubscription
        {
            get { return this.Expires && (m_productType == 'S'); }
        }

        public bool Expires
        {
            get { return (m_flags & LicFlag.Expires) != LicFlag.None; }
        }

        /// <summary>
        /// Recomputed from today's date on each read, independently of the error flags.
        /// </summary>
        public bool Expired
        {
            get
            {
                return !IsWithinActivationPeriod(m_daysBeforeExpiration);
            }
        }

        public string Serial
        {
            get
            {
                return BuildSerial();
            }
        }

        public string Message
        {
            get
            {
                return m_nagMessage;
            }
        }

        /// <summary>
        /// The expiry date minus today, truncated to whole days. With activation day A, 30 days and
        /// today A+10 it returns 20. After expiry the value is negative, and with 0 days it is A
        /// minus today.
        /// </summary>
        public int DaysRemaining
        {
            get
            {
                var now = DateTime.UtcNow.Date;
                var expirationDate = m_activationDate.AddDays(m_daysBeforeExpiration);

                TimeSpan daysRemaining = expirationDate - now;

                return (int)daysRemaining.TotalDays;
            }
        }

        public DateTime ActivationDate
        {
            get
            {
                return m_activationDate;
            }
        }

        /// <summary>
        /// Finds the first "key=" anywhere in the extra data by plain substring search, and reads
        /// the value up to the next ';' or the end. For example, with "a=1;caller=XY;b=2" and key
        /// "caller" it returns "XY". It returns null when the extra data is missing or the key is
        /// absent, and "" for "caller=;".
        /// </summary>
        public string GetExtraValue(string key)
        {
            int n;
            int num2;
            if (m_extra != null)
            {
                n = m_extra.IndexOf(string.Format(CultureInfo.InvariantCulture, "{0}=", new object[] { key }));
            }
            else
            {
                n = -1;
            }
            if (n == -1)
            {
                return null;
            }

            num2 = m_extra.IndexOf(';', n);
            if (num2 == -1)
            {
                num2 = m_extra.Length;
            }

            n += key.Length + 1;
            return m_extra.Substring(n, num2 - n);
        }

        internal string BuildSerial()
        {
            return BuildSerial(m_serialNumberHeader, m_serialNumber);
        }

        /// <summary>
        /// Interleaves the six-digit padded serial with the six-digit padded mask read backwards.
        /// The mask is serial × 13 × 27 × 17, multiplied further by each header byte up to the
        /// first zero byte. For example, serial 42 with an empty header gives the mask 250614 and
        /// the result "040106004522". Only the first six characters of each padded string are used.
        /// </summary>
        internal static string BuildSerial(string header, int serialNumber)
        {
            string snStr = (serialNumber).ToString(CultureInfo.InvariantCulture).PadLeft(SerialNumberDigitsCount, '0');
            uint snMask = (uint)(serialNumber * 13 * 27 * 17);
            byte[] bytes = Encoding.ASCII.GetBytes(header);
            int index = 0;
            while ((index < bytes.Length) && (bytes[index] != 0))
            {
                snMask *= bytes[index];
                index++;
            }
            string maskStr = snMask.ToString(CultureInfo.InvariantCulture).PadLeft(SerialNumberDigitsCount, '0');
            index = header.Length - 1;
            StringBuilder builder = new StringBuilder(header);
            int count = 0;
            int num4 = 0;
            while (count < (2 * SerialNumberDigitsCount))
            {
                char ch = snStr[num4];
                index = builder.Length;
                builder = builder.Insert(index, ch);
                count++;
                ch = maskStr[(SerialNumberDigitsCount - num4) - 1];
                index = builder.Length;
                builder = builder.Insert(index, ch);
                count++;
                num4++;
            }
            return builder.ToString();
        }

        /// <summary>
        /// callerApp takes precedence and must equal the public key token of the entry assembly;
        /// otherwise caller is checked against the constructors on the call stack. A mismatch only
        /// adds InvalidCaller and never clears it.
        /// </summary>
        internal void CheckCallerIdentity(Type type)
        {
            if (!string.IsNullOrEmpty(m_callerApp))
            {
                string publicKeyAsString = EldevexLicenseProvider.GetPublicKeyAsString(Assembly.GetEntryAssembly());
                if (m_callerApp != publicKeyAsString)
                {
                    m_errorFlags |= LicError.InvalidCaller;
                    return;
                }
            }
            else if (!string.IsNullOrEmpty(m_caller) && !EldevexLicenseProvider.GetPublicKeyFromCtorInStack(type, m_caller))
            {
                m_errorFlags |= LicError.InvalidCaller;
            }
        }

        internal bool HasCaller
        {
            get
            {
                return !string.IsNullOrEmpty(m_callerApp) ||
                       !string.IsNullOrEmpty(m_caller);
            }
        }

        /// <summary>
        /// Expired outranks NotFound; any other state, including no error, gives 3.
        /// </summary>
        public int GetRenderingErrorCode()
        {
            int num;
            if ((m_errorFlags & LicError.Expired) != LicError.None)
            {
                num = 1;
            }
            else if ((m_errorFlags & LicError.NotFound) != LicError.None)
            {
                num = 2;
            }
            else
            {
                num = 3;
            }
            return num;
        }

        /// <summary>
        /// Runs once per thread via a named data slot, and only for subscriptions. The reminder
        /// interval in days is the SUBNAG extra value, or 1, once expired; before expiry it is 1
        /// within 7 days, 3 within 30 days and 7 within 60 days, and there is no reminder beyond 60
        /// days. For example, with 20 days left the interval is 3: a reminder stored 2 days ago
        /// suppresses the UI, while one stored 3 days ago lets it show and records today. A zero
        /// interval returns before the thread marker is set.
        /// </summary>
        internal void ShowSubscriptionUIIfNeeded()
        {
            if (!IsSubscription)
            {
                return;
            }

            LocalDataStoreSlot valueKey = Thread.GetNamedDataSlot("ELDEVEX.SubscriptionExpired");
            if (Thread.GetData(valueKey) == null)
            {
                var lastActionReminder = 0;
                var daysRemaining = this.DaysRemaining;
                if (Expired)
                {
                    if (!Int32.TryParse(GetExtraValue("SUBNAG"), out lastActionReminder))
                    {
                        lastActionReminder = 1;
                    }
                }
                else
                {
                    if (daysRemaining <= 60)
                    {
                        lastActionReminder = daysRemaining <= 7 ? 1 : daysRemaining <= 30 ? 3 : 7;
                    }
                }

                if (lastActionReminder == 0)
                {
                    return;
                }

                bool showSubscriptionUiAllowed = true;
                RegistryKey subscriptionRegistry = Registry.CurrentUser.OpenSubKey(SubscriptionRegistryKeyName, true);
                if (subscriptionRegistry == null)
                {
                    subscriptionRegistry = Registry.CurrentUser.CreateSubKey(SubscriptionRegistryKeyName, RegistryKeyPermissionCheck.ReadWriteSubTree);
                }
                object lastReminderObject = subscriptionRegistry.GetValue("LastReminder");
                if (lastReminderObject != null)
                {
                    DateTime lastReminder;
                    if (DateTime.TryParse(lastReminderObject.ToString(), out lastReminder))
                    {
                        var lastReminderAge = (DateTime.UtcNow.Date - lastReminder).TotalDays;
                        // A stored date in the future gives a negative age and does not suppress
                        // the UI; an unparseable date does not suppress it either.
                        if ((lastReminderAge < lastActionReminder) && (lastReminderAge >= 0))
                        {
                            showSubscriptionUiAllowed = false;
                        }
                    }
                }

                if (showSubscriptionUiAllowed)
                {
                    subscriptionRegistry.SetValue("LastReminder", DateTime.UtcNow.Date.ToString());
                    ShowSubscriptionUI(daysRemaining);
                }
                subscriptionRegistry.Close();

                Thread.SetData(valueKey, true);
            }
        }

        /// <summary>
        /// Loads an assembly from a fixed path under the common program files folder and calls its
        /// static Show with the days remaining and the serial. A missing file, type or method
        /// throws to the caller.
        /// </summary>
        private void ShowSubscriptionUI(int daysRemaining)
        {
            string locationOfLmUi = System.IO.Path.Combine(
                                        Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                                        @"SysaVo\License Manager\SysaVo.LicenseManager.exe");
            Assembly assembly = Assembly.LoadFile(locationOfLmUi);
            Type type = assembly.GetType("SysaVo.LicenseManager.SubscriptionDesignTimeUI");
            MethodInfo methodToInvoke = type.GetMethod("Show");
            methodToInvoke.Invoke(null, new object[] { daysRemaining, Serial });
        }
    }
}
