/*
 * Finds named resources and opens them as streams, either from folders on disk or from an embedded
 * resource set, behind one IResourceLocalizator contract. Each of the three implementations
 * exposes static instances for SVG images, palettes and digital mappings. A chained localizator
 * holds one embedded and one file localizator per kind. It asks each one, in order, whether it can
 * supply a name before it opens the stream. The file search walks whole directory trees and, among
 * files with the same name, picks the one written most recently.
 */
using System;
using System.Collections;
using System.IO;
using System.Resources;
using System.Text;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Customization.Loading
{
  /// <summary>
  /// Callers check CanGetResourceStream before calling GetResourceStream, because the
  /// implementations differ in what GetResourceStream does for a name they cannot find: the file
  /// and manager-backed versions throw, while the chained version returns null.
  /// </summary>
  internal interface IResourceLocalizator
  {
    #region Methods (2) 
    // Public Methods (1) 

    Stream GetResourceStream(string resourceName, Encoding encoding);
    bool CanGetResourceStream(string resourceName);
    #endregion Methods 

    #region Properties (1) 

    /// <summary>
    /// Text for diagnostics that names the source; the chained localizator joins the names of its
    /// members.
    /// </summary>
    string Name
    {
      get;

    }
    #endregion Properties 
  }

  /// <summary>
  /// Looks a resource up by exact file name in a fixed subfolder, first below the process current
  /// directory and then below the product resource path.
  /// </summary>
  internal class FileResourceLocalizator : IResourceLocalizator
  {
    #region Fields (4) 

    public static readonly FileResourceLocalizator SvgLocalizator;
    public static readonly FileResourceLocalizator PaletteLocalizator;
    public static readonly FileResourceLocalizator MappingLocalizator;
    /// <summary>
    /// Subfolder appended to each search root, for example "palettes"; set once by the private
    /// constructor.
    /// </summary>
    private string m_subFolderName;
    #endregion Fields 

    #region Constructors (3) 

    /// <summary>
    /// The constructor is private and only called here, so these three are the only file
    /// localizators, one per resource kind; the chained localizators pick them up.
    /// </summary>
    static FileResourceLocalizator()
    {
      SvgLocalizator = new FileResourceLocalizator("svg");
      PaletteLocalizator = new FileResourceLocalizator("palettes");
      MappingLocalizator = new FileResourceLocalizator("DigitalMapping");
    }

    private FileResourceLocalizator( string subFolderName)
    {
      m_subFolderName = subFolderName ;
    }

    private static string ResolvePath(string subFolder)
    {      
      if (File.Exists(subFolder))
      {
        FileInfo fi = new FileInfo(subFolder);
        return fi.FullName ;
      }
      string fullPath = Path.Combine(Singleton<ProductInfo>.Instance.InstallPath, subFolder);
      if(Directory.Exists(fullPath))
        return fullPath;
      throw new DirectoryNotFoundException("The directory of the file resourcer locator was not found.");
    }

    #endregion Constructors 

    #region Methods (6) 
    // Private Methods (2) 

    /// <summary>
    /// This function will also search into a subfolder of the current folder.
    /// If the resource is found in different directories, the resource with the latest timestamp will be opened. 
    /// </summary>
    private FileInfo ResolveResourcePath(string resourceName)
    {
      FileInfo resource = null ;
      // The current-directory tree is searched first: for subfolder "palettes" the walk starts at
      // <current>\palettes and covers every folder below it.
      DirectoryInfo startingDirectory = new DirectoryInfo( Path.Combine(Environment.CurrentDirectory , m_subFolderName ) );
      if (startingDirectory.Exists)
      {
        ResourceResolver resResolver = new ResourceResolver(resourceName, startingDirectory);
        resource = resResolver.Resolve();
      }
      // The resource-path tree is searched only when the first tree had no match. A match under
      // the current directory therefore wins even if the copy under the resource path is newer,
      // because timestamps are compared only within one tree.
      if (resource == null)
      {
        startingDirectory = new DirectoryInfo(Path.Combine(Singleton<ProductInfo>.Instance.ResourcePath, m_subFolderName));
        if (startingDirectory.Exists)
        {
          ResourceResolver resResolver = new ResourceResolver(resourceName, startingDirectory);
          resource = resResolver.Resolve();
        }
      }
      // Null when neither tree holds a file of that name, including when neither root folder
      // exists.
      return resource;
    }

    // Public Methods (4) 

    public Stream GetResourceStream(string resourceName , Encoding encoding)
    {
      // A null search result makes resource.FullName throw, so this relies on CanGetResourceStream
      // having returned true. The search runs again here and walks the trees a second time. The
      // caller owns and must dispose the returned FileStream.
      FileInfo resource = ResolveResourcePath(resourceName);
      return new FileStream(resource.FullName , FileMode.Open , FileAccess.Read);
    }
    public bool CanGetResourceStream(string resourceName)
    {
      return ResolveResourcePath(resourceName) != null;
    }

    #endregion Methods 

    #region Properties (1) 

    public string Name
    {
      get
      {
        // Reports the product install path, while the search itself uses the current directory and
        // the resource path.
        return String.Format("FileSystem ({0})", Singleton<ProductInfo>.Instance.InstallPath);
      }
    }
    #endregion Properties 
    #region Classes (2) 

    /// <summary>
    /// Collects every file with the exact resource name in a directory tree and keeps the most
    /// recently written one. An instance can be resolved more than once, because Resolve clears
    /// earlier matches first.
    /// </summary>
    private class ResourceResolver
    {
      #region Fields (3) 

      private ArrayList m_foundResources;
      private string m_resourceName;
      private DirectoryInfo m_startingDirectory;
      #endregion Fields 

      #region Constructors (1) 

      //
      //Goes along the subdirectory of the start directory, and builds a list off file resources
      //Where all the file resources have the specified file name.
      //
      public ResourceResolver(string resourceName, DirectoryInfo startingDirectory)
      {
        m_foundResources = new ArrayList();
        m_startingDirectory = startingDirectory;
        m_resourceName = resourceName;
      }
      #endregion Constructors 

      #region Methods (3) 

      // Private Methods (3) 

      private void AddResource(FileInfo fi)
      {
        m_foundResources.Add(fi);
      }
      /// <summary>
      /// The walk is depth first: a folder's own candidate is added before its subfolders are
      /// visited, in the order GetDirectories returns them. Errors from GetDirectories are not
      /// caught here and propagate to the caller.
      /// </summary>
      private void Resolve(DirectoryInfo currentDirectory)
      {
        if (currentDirectory.Exists)
        {
          string candidatePath = Path.Combine(currentDirectory.FullName, m_resourceName);
          if (File.Exists(candidatePath))
          {
            AddResource(new FileInfo(candidatePath));
          }
          foreach (DirectoryInfo subDirectory in currentDirectory.GetDirectories())
          {
            Resolve(subDirectory);
          }
        }
      }
      //
      //Returns the file info of the resource with the latest timestamp among all resources
      //that use to same file name.
      //
      public FileInfo Resolve()
      {
        // Clearing keeps a second call from counting the matches of the first call again.
        m_foundResources.Clear();
        Resolve(m_startingDirectory);
        FileInfo foundFi = null;
        foreach (FileInfo fi in m_foundResources)
        {
          // The first match seeds the choice, and a later match replaces it only when its
          // LastWriteTime is strictly later. Example: matches written at tick 100 and then tick
          // 200 give the second; two written at tick 100 give the one found first in the walk.
          if (foundFi == null)
          {
            foundFi = fi;
          }
          else
          {
            DateTime foundFiTimeStamp = fi.LastWriteTime;
            if (foundFiTimeStamp.Ticks > foundFi.LastWriteTime.Ticks)
            {
              foundFi = fi;
            }
          }
        }
        return foundFi;
      }

      #endregion Methods 
    }

    /// <summary>
    /// Lets StreamReader detect the encoding. CurrentEncoding is only settled after reading, so the
    /// whole file is read before the encoding is returned.
    /// </summary>
    private class NETFileEncodingProbe : IFileEncodingProbe
    {
      #region Fields (1) 

      private FileInfo m_fi;
      #endregion Fields 

      #region Constructors (1) 

      public NETFileEncodingProbe(FileInfo fi)
      {
        m_fi = fi;
      }
      #endregion Constructors 

      #region Properties (1) 

      public FileInfo File
      {
        get
        {
          return m_fi;
        }
      }
      #endregion Properties 

      #region Methods (1) 

      // Public Methods (1) 

      public Encoding DetermineEncoding()
      {
        using (StreamReader sr = new StreamReader(m_fi.FullName , true))
        {
          sr.ReadToEnd();
          return sr.CurrentEncoding;
        }
      }
      #endregion Methods 
    }

    /// <summary>
    /// Chooses an encoding from the first bytes of the file alone, without decoding the rest.
    /// </summary>
    private class BOMFileEncodingProbe : IFileEncodingProbe
    {
      #region Fields (1) 

      private FileInfo m_fi;
      #endregion Fields 

      #region Constructors (1) 

      public BOMFileEncodingProbe(FileInfo fi)
      {
        m_fi = fi;
      }
      #endregion Constructors 

      #region Properties (1) 

      public FileInfo File
      {
        get
        {
          return m_fi;
        }
      }
      #endregion Properties 
      #region Methods (1) 

      // Public Methods (1) 

      public Encoding DetermineEncoding()
      {
        Encoding enc = null;
        using (FileStream fs = new FileStream(m_fi.FullName , FileMode.Open , FileAccess.Read , FileShare.Read))
        {
          if (fs.CanSeek)
          {
            // Reads at most four bytes; on a shorter file the remaining array slots stay zero. A
            // file with no recognised prefix falls through to Encoding.Default.
            byte[] bom = new byte[4];
            fs.Read(bom , 0 , 4);

            if (bom[0] == 0xef && bom[1] == 0xbb && bom[2] == 0xbf)
              enc = Encoding.UTF8;
            else if (bom[0] == 0xff && bom[1] == 0xfe)
              enc = Encoding.Unicode; //UTF-16LE
            else if (bom[0] == 0xfe && bom[1] == 0xff)
              enc = Encoding.Unicode; //UTF-16BE
            else if (bom[0] == 0 && bom[1] == 0 && bom[2] == 0xfe && bom[3] == 0xff)
              enc = Encoding.Unicode; //UTF-32BE
            else
              enc = Encoding.Default; //Default ANSII
          }
          else
          {
            enc = Encoding.ASCII;
          }
        }
        return enc;
      }
      #endregion Methods 
    }

    /// <summary>
    /// Common shape of the two encoding probes: the file being probed and a way to name its
    /// encoding.
    /// </summary>
    private interface IFileEncodingProbe
    {
      #region Properties (1) 

      FileInfo File
      {
        get;
      }
      #endregion Properties 
      #region Methods (1) 

      Encoding DetermineEncoding();
      #endregion Methods 
    }
    #endregion Classes 
  }
  /// <summary>
  /// Reads resources through a ResourceManager. String entries become bytes in the requested
  /// encoding, and byte-array entries are wrapped as they are.
  /// </summary>
  internal class EmbeddedResourceLocalizator : IResourceLocalizator, IDisposable
  {
    #region Constants (1) 
    private const string c_libraryName = "GfxWin.Library";
    #endregion 
    #region Fields (4) 

    public static readonly EmbeddedResourceLocalizator SvgLocalizator;
    public static readonly EmbeddedResourceLocalizator PaletteLocalizator;
    public static readonly EmbeddedResourceLocalizator MappingLocalizator;
    /// <summary>
    /// Null only for an instance built without a resource file name; then both lookups fall back to
    /// ShareUtils.GetResourceStream.
    /// </summary>
    private ResourceManager m_resourceManager;
    #endregion Fields 

    #region Constructors (2) 

    /// <summary>
    /// The Svg instance uses the library-name constant, while palettes and mappings use their own
    /// resource set names; these are the instances the chained localizators hold.
    /// </summary>
    static EmbeddedResourceLocalizator()
    {
      SvgLocalizator = new EmbeddedResourceLocalizator(c_libraryName);
      PaletteLocalizator = new EmbeddedResourceLocalizator("Palettes");
      MappingLocalizator = new EmbeddedResourceLocalizator("DigitalMappings");
    }
    private EmbeddedResourceLocalizator() : this(null)
    {
    }
    private EmbeddedResourceLocalizator( string resourceFileName)
    {   
      if (resourceFileName != null)
      {
        m_resourceManager = ShareUtils.CreateResourceManager(resourceFileName);
      }
    }

    #endregion Constructors 

    #region Methods (3) 
    // Public Methods (3) 

    public void Dispose()
    {
      if (m_resourceManager != null)
        m_resourceManager.ReleaseAllResources();
    }
    public Stream GetResourceStream(string resourceName , Encoding encoding)
    {
      if (m_resourceManager != null)
      {
        // GetObject returns null for a missing name, and GetType then throws, so this path also
        // expects CanGetResourceStream first. A string entry needs a non-null encoding, and an
        // entry that is neither a string nor a byte array fails the cast.
        object resourceObject = m_resourceManager.GetObject(resourceName);
        Stream ms;
        if (resourceObject.GetType() == typeof(string))
        {
          ms = new MemoryStream(encoding.GetBytes((string)resourceObject));
        }
        else
        {
          ms = new MemoryStream((byte[])resourceObject);
        }
        return ms;
      }
      else
      {
        return ShareUtils.GetResourceStream(resourceName);
      }
    }



    public bool CanGetResourceStream(string resourceName)
    {
      if (m_resourceManager != null)
      {
        try
        {
          // Any exception from the lookup, such as a missing resource set, becomes false. A plain
          // miss is also written to the trace listeners.
          bool result = m_resourceManager.GetObject(resourceName) != null;
          System.Diagnostics.Trace.WriteLineIf(!result ,
            String.Format("The resource ({0}) was not found in the embedded resources." ,
                                      resourceName));
          return result;
        }
        catch
        {
          return false;
        }
      }
      else
        return ShareUtils.GetResourceStream(resourceName) != null;
    }
    #endregion Methods 

    #region Properties (1) 

    public string Name
    {
      get
      {
        // BaseName identifies the manager's resource set; "Null" marks an instance with no
        // manager.
        return String.Format("EmbeddedResource ({0})" , 
          m_resourceManager == null ? "Null" : m_resourceManager.BaseName); 
      }
    }
    #endregion 
  }

  /// <summary>
  /// Asks a fixed, ordered list of localizators and serves a resource from the first one that can
  /// supply it.
  /// </summary>
  internal class ChainedResourceLocalizator : IResourceLocalizator
  {
    #region Fields (4) 

    public static readonly ChainedResourceLocalizator SvgLocalizator;
    public static readonly ChainedResourceLocalizator PaletteLocalizator;
    public static readonly ChainedResourceLocalizator DigitalMappingLocalizator;
    /// <summary>
    /// Position in the list is priority, with index 0 asked first. The list is filled only by the
    /// static constructor, so each chain holds exactly two localizators: one embedded and one file.
    /// </summary>
    readonly ArrayList m_localizators;
    #endregion Fields 

    #region Constructors (2) 

    static ChainedResourceLocalizator()
    {
      SvgLocalizator = new ChainedResourceLocalizator();
      SvgLocalizator.AddLocalizator(EmbeddedResourceLocalizator.SvgLocalizator);

      PaletteLocalizator = new ChainedResourceLocalizator();
      PaletteLocalizator.AddLocalizator(EmbeddedResourceLocalizator.PaletteLocalizator);

      DigitalMappingLocalizator = new ChainedResourceLocalizator();
      DigitalMappingLocalizator.AddLocalizator(EmbeddedResourceLocalizator.MappingLocalizator);

      //Write Them in order to be sure to have this version fisrt.
      {
        // The embedded localizator is already in each chain, so this flag only decides the order.
        // True puts the file localizator first and the embedded one second; false gives embedded,
        // then file.
        bool searchResourceInFSFirst = AssemblySettings.Current.SearchResourceInFileSystemFirst;
        SvgLocalizator.AddLocalizator(FileResourceLocalizator.SvgLocalizator , searchResourceInFSFirst);
        PaletteLocalizator.AddLocalizator(FileResourceLocalizator.PaletteLocalizator , searchResourceInFSFirst);
        DigitalMappingLocalizator.AddLocalizator(FileResourceLocalizator.MappingLocalizator , searchResourceInFSFirst);
      }
    }
    private ChainedResourceLocalizator()
    {
      m_localizators = new ArrayList();
    }
    private void AddLocalizator( IResourceLocalizator localizator )
    {
      AddLocalizator(localizator , false) ;
    }
    private void AddLocalizator( IResourceLocalizator localizator, bool insertAtTheBeginning)
    {
      if (insertAtTheBeginning)
        m_localizators.Insert(0, localizator);
      else
        m_localizators.Add(localizator);
    }
    #endregion Constructors 

    #region Methods (4) 

    // Public Methods (2) 

    /// <summary>
    /// Returns the first stream from resource that can be open.
    /// The first resource is the closest one. Then embedded resource.
    /// </summary>
    /// <param name="resourceName">The fileName of the resource (with extension).</param>
    /// <returns>The first stream from resource that can be open.</returns>
    public Stream GetResourceStream(string resourceName , Encoding encoding)
    {
      // Each candidate is asked CanGetResourceStream first, because the file and manager-backed
      // GetResourceStream throw for a missing name. Returns null when no candidate can supply the
      // name; the caller owns any stream returned.
      foreach (IResourceLocalizator loader in m_localizators)
      {
        if (loader.CanGetResourceStream(resourceName))
        {
          return loader.GetResourceStream(resourceName, encoding);
        }
      }
      return null;
    }

    /// <summary>
    /// Returns true if at least one localizator can retreive the resource
    /// </summary>
    public bool CanGetResourceStream(string resourceName)
    {
      foreach (IResourceLocalizator loader in m_localizators)
      {
        if (loader.CanGetResourceStream(resourceName))
          return true;
      }
      return false;
    }


    #endregion Methods 

    #region Properties (1) 

    public string Name
    {
      get
      {
        StringBuilder sb = new StringBuilder();
        sb.Append("Chained Localizator (");
        foreach (IResourceLocalizator loader in m_localizators)
        {
          sb.Append(loader.Name);
          sb.Append(", ");
        }
        // Removes the separator after the last name, giving "Chained Localizator (A, B)" for
        // member names A and B. Each chain holds two members, so there is always a separator to
        // remove.
        sb.Length -= ", ".Length;
        sb.Append(")");

        return sb.ToString();
      }
    }
    #endregion Properties 
  }
}
