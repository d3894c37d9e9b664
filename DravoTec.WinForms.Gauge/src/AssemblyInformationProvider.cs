/*
 * Reads version and descriptive metadata of one assembly through reflection and the file's version
 * resource, giving an empty string in place of a missing value for the string properties. The
 * static constructor builds one shared instance for the assembly that holds the type returned by
 * ShareUtils.GetACorePublicType, exposed as Current; further instances can be built for any
 * assembly. Each attribute-backed property goes through GetAssemblyAttribute and falls back to an
 * empty string when the attribute is not declared.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace DravoTec.WinForms.Gauge
{
  internal class AssemblyInformationProvider
  {
    readonly Assembly m_assembly;

    public AssemblyInformationProvider(Assembly assembly)
    {
      m_assembly = assembly;
    }

    public Assembly CurrentAssembly
    {
      get { return m_assembly; }
    }

    /// <summary>
    /// Set once by the static constructor and read through Current.
    /// </summary>
    static AssemblyInformationProvider s_current;

    #region Reflection accessors

    public string FileVersion
    {
      get
      {
        FileVersionInfo info;
        string fileVersion;
        // Any failure while reading the version resource, such as an assembly with no file
        // location, ends in an empty string instead of an exception.
        try
        {
          info = FileVersionInfo.GetVersionInfo(CurrentAssembly.Location);
          fileVersion = string.Format("{0}.{1}.{2}.{3}", info.FileMajorPart, info.FileMinorPart, info.FileBuildPart, info.FilePrivatePart);
        }
        catch
        {
          fileVersion = string.Empty;
        }
        return fileVersion;
      }
    }

    public Version AssemblyVersion
    {
      get
      {
        // Comes from the assembly identity, not from the file version resource, so it can differ
        // from FileVersion.
        return (CurrentAssembly.GetName().Version);
      }
    }

    public string InformationalVersion
    {
      get
      {
        AssemblyInformationalVersionAttribute asia = (AssemblyInformationalVersionAttribute)GetAssemblyAttribute(typeof(AssemblyInformationalVersionAttribute));
        if (asia == null)
        {
          return string.Empty;
        }
        return (asia.InformationalVersion);
      }
    }

    /// <summary>
    /// Looks only at attributes declared on this assembly and returns the first match, or null when
    /// there is none.
    /// </summary>
    public Attribute GetAssemblyAttribute(Type attributeType)
    {
      object[] attributes = CurrentAssembly.GetCustomAttributes(attributeType, false);
      if (attributes.Length > 0)
      {
        return (Attribute)attributes[0];
      }

      return null;
    }

    public string Title
    {
      get
      {
        AssemblyTitleAttribute asm = (AssemblyTitleAttribute)GetAssemblyAttribute(typeof(AssemblyTitleAttribute));
        if (asm != null)
        {
          return asm.Title;
        }
        return string.Empty;
      }
    }

    public string Trademark
    {
      get
      {
        AssemblyTrademarkAttribute asm = (AssemblyTrademarkAttribute)GetAssemblyAttribute(typeof(AssemblyTrademarkAttribute));
        if (asm != null)
        {
          return asm.Trademark;
        }
        return string.Empty;
      }
    }

    public string Copyright
    {
      get
      {
        AssemblyCopyrightAttribute asm = (AssemblyCopyrightAttribute)GetAssemblyAttribute(typeof(AssemblyCopyrightAttribute));
        if (asm != null)
        {
          return asm.Copyright;
        }
        return string.Empty;
      }
    }

    public string Company
    {
      get
      {
        AssemblyCompanyAttribute asm = (AssemblyCompanyAttribute)GetAssemblyAttribute(typeof(AssemblyCompanyAttribute));
        if (asm != null)
        {
          return asm.Company;
        }
        return string.Empty;
      }
    }

    public string Product
    {
      get
      {
        AssemblyProductAttribute asm = (AssemblyProductAttribute)GetAssemblyAttribute(typeof(AssemblyProductAttribute));
        if (asm != null)
        {
          return asm.Product;
        }
        return string.Empty;
      }
    }

    public string Description
    {
      get
      {
        AssemblyDescriptionAttribute asm = (AssemblyDescriptionAttribute)GetAssemblyAttribute(typeof(AssemblyDescriptionAttribute));
        if (asm != null)
        {
          return asm.Description;
        }
        return string.Empty;
      }
    }
    #endregion

    #region Statics

    /// <summary>
    /// Runs once, before Current is first read or an instance is first created.
    /// </summary>
    static AssemblyInformationProvider()
    {
      s_current = new AssemblyInformationProvider(ShareUtils.GetACorePublicType().Assembly);
    }

    public static AssemblyInformationProvider Current
    {
      get { return s_current; }
    }

    #endregion

  }
}
