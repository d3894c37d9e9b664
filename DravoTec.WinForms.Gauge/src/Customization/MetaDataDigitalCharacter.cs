/*
 * Metadata for one cell of a digital display: its image location and the DigitalMappingType it is
 * drawn with, plus a volume value for LED cells. Clone goes through the copy constructor, which
 * copies the mapping type and the volume and builds a new image object.
 */
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Customization.Loading ;

namespace DravoTec.WinForms.Gauge.Customization
{
  public abstract class MetaDataDigitalCharacter : MetaDataNonComposite
  {
    #region Fields (1) 

    readonly DigitalMappingType m_mapping;
    #endregion Fields 

    #region Constructors (2) 

    /// <summary>
    /// Digital characters always use horizontal orientation.
    /// </summary>
    public MetaDataDigitalCharacter(string location, DigitalMappingType mapping) : base(location , Orientation.Horizontal)
    {
      m_mapping = mapping;
    }
    public MetaDataDigitalCharacter(MetaDataDigitalCharacter character)
      : base(character)
    {
      m_mapping = character.Mapping;
    }
    #endregion Constructors 

    #region Properties (1) 

    public DigitalMappingType Mapping
    {
      get
      {
        return m_mapping;
      }
    }
    #endregion Properties 
  }

  public sealed class MetaDataLedCharacter : MetaDataDigitalCharacter
  {
    #region Fields (1) 

    float m_volume;
    #endregion Fields 

    #region Constructors (2) 

    // Public Constructors (2) 

    public MetaDataLedCharacter(string location)
      : base(location, DigitalMappingType.Led) 
    {
      // New LED characters start with volume 0.09; copies take the source's value instead.
      m_volume = 0.09f;
    }
    public MetaDataLedCharacter(MetaDataLedCharacter character) : base (character)
    {
      m_volume = character.Volume ;
    }

    #endregion Constructors 

    #region Methods (2) 

    // Public Methods (2) 

    public override object Clone()
    {
      return new MetaDataLedCharacter(this);
    }
    #endregion Methods 

    #region Properties (1) 

    public float Volume
    {
      get
      {
        return m_volume;
      }
      set
      {
        m_volume = value ;
      }
    }
    #endregion Properties 
  }
}
