/*
 * Declares the constant version suffix ".8" for the WinForms library.
 */
#region WinForms version
namespace SysaVo.WinForms.Internal
{
  internal class LibraryInfo
  {
    public const string VersionSuffix = ".8";
  }
}
#endregion
