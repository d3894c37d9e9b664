/*
 * Decides which color each gauge target is painted with. A provider is built once from a color
 * list and a list of target-to-index mappings. These are given directly or loaded from two
 * resources through the palette loaders, and the resolved color is stored per target. Targets with
 * no mapping get the first color.
 */
#define TRACE
using System;
using System.Collections;
using System.Drawing;
using DravoTec.WinForms.Gauge.Customization.Loading;

namespace DravoTec.WinForms.Gauge.Customization
{
  internal class PaletteProvider
  {
    #region Fields (2) 

    Color m_defaultColor;
    readonly System.Collections.Hashtable m_hash = new Hashtable();

    #endregion Fields 

    #region Constructors (2) 

    public PaletteProvider(PaletteColorCollection colors , PaletteMappingCollection mappings)
    {
      BuildHash(colors , mappings);
    }
    public PaletteProvider( Resource colorResource , Resource mappingResource)
    {
      // Uses the one-argument Load, so noResolveException is false for both resources.
      PaletteColorLoader pcl = new PaletteColorLoader();
      PaletteMappingLoader pml = new PaletteMappingLoader();
      BuildHash((PaletteColorCollection)pcl.Load(colorResource) , (PaletteMappingCollection)pml.Load(mappingResource));
    }

    #endregion Constructors 

    #region Methods (2) 
    // Private Methods (1) 


    private void BuildHash(PaletteColorCollection colors , PaletteMappingCollection mappings)
    {

      // An index at or past the end falls back to color 0, and a later mapping for a target
      // overwrites an earlier one. Example: colors [Red, Blue] with Section2 mapped to index 5
      // stores Red for Section2. A negative index, or any mapping when colors is empty, makes the
      // indexer throw.
      foreach (PaletteMapping m in mappings)
      {
        m_hash[m.Target] = colors[m.ColorIndex >= colors.Count ? 0 : m.ColorIndex];
      }
      // Color.Empty marks an empty palette; otherwise unmapped targets get the first color.
      if (colors.Count == 0)
      {
        m_defaultColor = Color.Empty;
      }
      else
      {
        m_defaultColor = colors[0];
      }
    }
    // Internal Methods (2) 

    internal static PaletteMappingTarget GetRangePaletteTarget(int index)
    {
      if (index < 0) //For Linear, Section type is global.
        return PaletteMappingTarget.Section1;

      // Ranges cycle through three section targets. Indexes 0 and 3 give Section1, 1 and 4 give
      // Section2, and 2 and 5 give Section3.
      switch (index % 3)
      {
        case 0:
          return PaletteMappingTarget.Section1;
        case 1:
          return PaletteMappingTarget.Section2;
        case 2:
        default:
          return PaletteMappingTarget.Section3;
      }
    }

    internal Color GetColor(PaletteMappingTarget target)
    {
      // Hashtable returns null for a missing key, and stored colors are boxed, so null here means
      // the target has no mapping.
      object objColor = m_hash[target];
      if (objColor == null)
        return m_defaultColor;

      return (Color)objColor;
    }

    #endregion Methods 
  }


  internal sealed class PaletteMapping
  {
    #region Constants (1) 

    private const PaletteMappingTarget c_defaultMappingTarget = PaletteMappingTarget.Default;
    #endregion Constants 

    #region Fields (2) 

    int m_colorIndex;
    PaletteMappingTarget m_target;
    #endregion Fields 

    #region Constructors (2) 

    /// <summary>
    /// The default mapping points the Default target at color 0.
    /// </summary>
    public PaletteMapping()
      : this(0 , PaletteMappingTarget.Default)
    {
    }
    public PaletteMapping(int colorIndex , PaletteMappingTarget target)
    {
      m_colorIndex = colorIndex;
      m_target = target;
    }
    #endregion Constructors 

    #region Properties (2) 

    public int ColorIndex
    {
      get
      {
        return m_colorIndex;
      }
    }
    public PaletteMappingTarget Target
    {
      get
      {
        return m_target;
      }
    }
    #endregion Properties 
  }
  
    /// <summary>
    /// Typed wrapper over CollectionBase that stores boxed Color values; the indexer throws for an
    /// index outside the list.
    /// </summary>
    internal sealed class PaletteColorCollection : System.Collections.CollectionBase
    {
      public Color this[int index]
      {
        get
        {
          return (Color)List[index];
        }
      }

      public int Add(Color color)
      {
        return List.Add(color);
      }
  }

  internal sealed class PaletteMappingCollection : System.Collections.CollectionBase
  {
    //OverLoaded Methods (1) 

    public PaletteMapping this[int index]
    {
      get
      {
        return (PaletteMapping)List[index];
      }
    }
    // Public Methods (1) 

    public void Add(PaletteMapping mapping)
    {
      // Null mappings are rejected, so BuildHash can read Target and ColorIndex without checks.
      if (mapping == null)
      {
        throw new ArgumentNullException();
      }
      List.Add(mapping);
    }
  }
}
