/*
 * Declares the license flag and error bit sets, the integer rendering error codes and the
 * watermark modes used by the licensing code.
 */
using System;
using Microsoft.Win32;

namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Each member is a single bit, so several flags combine with bitwise OR; None (0) means no
	/// flag is set.
	/// </summary>
	[Flags]
	internal enum LicFlag {
		None = 0,
		Date = 0x00000001,
		Serial = 0x00000002,
		Expires = 0x00000004,
		CPU = 0x00000008,
		Header = 0x00000010,
		Code = 0x00000020,
		Extra = 0x00000040,
		GUID = 0x00000080,
		ProdType = 0x00000100,
		nInstall = 0x00000200,
		NagDays = 0x00000400,
		MACInfo = 0x00000800,
		ProdSubType = 0x00001000,
		InstallError = 0x00002000,
		Watermark = 0x00004000,
		BeforeNagMsg = 0x00008000,
		AfterNagMsg = 0x00010000,
		ExtraSerial = 0x00020000,
		MacInfoWeb = 0x00040000,
		Local = 0x00080000,
		InitError = 0x00100000,
		RunTimeOnly = 0x00200000,
		Valid = 0x01000000,
		LocalFailed = 0x02000000,
		ShowWatermark = 0x04000000,
		NagLocal = 0x08000000,
		MACInfoIsLocal = 0x10000000
	}
	/// <summary>
	/// Errors are bits too, so one check can report several failures at once; None (0) means no
	/// error bit is set.
	/// </summary>
	[Flags]
	internal enum LicError {
		None = 0,
		NotChecked = 0x00000001,
		NotFound = 0x00000002,
		InvalidNoKey = 0x00000004,
		InvalidKeySec = 0x00000008,
		InvalidDelim = 0x00000010,
		InvalidBase64 = 0x00000020,
		InvalidSha = 0x00000040,
		InvalidRsa = 0x00000080,
		InvalidXSign = 0x00000100,
		InvalidSign = 0x00000200,
		InvalidKeyUnk = 0x00000400,
		InvalidNoValue = 0x00000800,
		InvalidValueUnk = 0x00001000,
		InvalidCaller = 0x00002000,
		NoLicString = 0x00004000,
		RunTimeOnly = 0x00008000,
		Expired = 0x00010000,
		NagLocal = 0x00020000,
		MacInfo = 0x00040000,
		/// <summary>
		/// MacInfoDetail spans three bits (0x10000000, 0x20000000 and 0x40000000), unlike the
		/// single-bit members above, so test it with a mask rather than equality.
		/// </summary>
		MacInfoDetail = 0x70000000
	}
	/// <summary>
	/// Plain int constants rather than an enum; Unknown is 0.
	/// </summary>
	internal static class RenderingErrorCode {
		internal const int Unknown = 0;
		internal const int LicenseExpired = 1;
		internal const int LicenseNotFound = 2;
		internal const int LicenseError = 3;
	}
	/// <summary>
	/// Not marked Flags, yet Always (3) equals BeforeNag (1) OR AfterNag (2).
	/// </summary>
	internal enum WatermarkFlags {
		None = 0,
		BeforeNag = 1,
		AfterNag = 2,
		Always = 3
	}
}
