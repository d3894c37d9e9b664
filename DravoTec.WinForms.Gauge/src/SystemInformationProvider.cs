/*
 * Builds a short operating-system description from Environment.OSVersion and appends the
 * service-pack string read through the Win32 GetVersionEx call.
 */
using System;
using System.Runtime.InteropServices;

namespace DravoTec.WinForms.Gauge
{
	internal class SystemInformationProvider
	{
 	     [StructLayout(LayoutKind.Sequential, CharSet=CharSet.Ansi)]
     private struct OSVERSIONINFO
     {
      public int dwOSVersionInfoSize;
      public int dwMajorVersion;
      public int dwMinorVersion;
      public int dwBuildNumber;
      public int dwPlatformId;
      [MarshalAs(UnmanagedType.ByValTStr, SizeConst=128)]
      public string szCSDVersion;
     };

		[DllImport("kernel32.dll")]
	  private static extern short GetVersionEx(ref OSVERSIONINFO o);

		public static string OS
		{
			get
			{
				return String.Format("{0} {1}.{2} ({3})", Environment.OSVersion.Platform, Environment.OSVersion.Version.Major, Environment.OSVersion.Version.Minor, ServicePack);
			}
		}

		public static string ServicePack
		{
			get
			{
				OSVERSIONINFO os;
				os = new OSVERSIONINFO();
				// GetVersionEx needs the size field set before the call, and the fixed
				// 128-character string is part of that size.
				os.dwOSVersionInfoSize = Marshal.SizeOf(typeof(OSVERSIONINFO));
				GetVersionEx(ref os);
				// An empty service-pack string is replaced by a readable message for the
				// parentheses in OS.
				if (os.szCSDVersion == "") 
				{ 
					return "No Service Pack Installed";
				}
				return os.szCSDVersion;
			}
		}
	}
}
