/*
 * Fetches a license string for a type and reports any failure as LicError flags.
 */
using System;

namespace SysaVo.WinForms.Internal {
	internal interface ILicenseProvider {
		/// <summary>
		/// licError is passed by ref so the caller gets the error bits alongside the returned
		/// string.
		/// </summary>
		string GetLicenseString(Type type, ref LicError licError);
		void Invalidate();
	}
}
