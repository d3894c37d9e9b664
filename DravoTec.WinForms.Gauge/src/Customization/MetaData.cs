/*
 * Describes the images a gauge part is drawn from and how they are placed. A part is either a
 * single image or a left, center and right triple, where a side may be empty, mirrored from the
 * other side, and scaled by a ratio. Load and Dispose pass down to every image a part holds, and
 * copy constructors back Clone by building new image objects. MetaData also caches preferred
 * anchor points for one gauge type, read from the image state of the image that carries the
 * metadata.
 */
#define TRACE
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using DravoTec.WinForms.Gauge.Customization.Loading;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.VectorialEngine;
namespace DravoTec.WinForms.Gauge.Customization
{
  /// <summary>
  /// One side of a composite part: an optional image, how it is mirrored, and a ratio that starts
  /// at 1.
  /// </summary>
  [TypeConverter(typeof(ExpandableObjectConverter))]
  public sealed class MetaDataCompositeExtremity : IDisposable
  {
    #region Fields (10) 
    private readonly MetaDataImage m_image;
    private readonly SymmetricProjection m_projection;
    internal MetaDataCompositeExtremity( MetaDataImage extremity ) : this(extremity, SymmetricProjection.None)
    {   
    }
    private float m_ratio = 1;
    internal MetaDataCompositeExtremity( MetaDataImage extremity, SymmetricProjection projection )
    {
      m_image = extremity;
      m_projection = projection;
    }
    /// <summary>
    /// The copy rebuilds the image, when there is one, from the source so the two do not share it;
    /// projection and ratio are copied as values.
    /// </summary>
    internal MetaDataCompositeExtremity( MetaDataCompositeExtremity extremity )
    {
      if (extremity.Image != null)
        m_image = new MetaDataImage(extremity.Image);
      m_projection = extremity.Projection;
      m_ratio = extremity.Ratio;
    }
    /// <summary>
    /// Shared instance with no image, used for every missing side built by MetaDataComposite. Since
    /// it is one object with a settable Ratio, setting its Ratio affects every such side.
    /// </summary>
    public static MetaDataCompositeExtremity EmptyExtremity = new MetaDataCompositeExtremity( null , SymmetricProjection.None );
    #endregion Fields 
    #region Properties (4) 
    public bool IsEmpty
    {
      get
      { return m_image == null; }
    }
    public float Ratio
    {
      get { return m_ratio; }
      set { m_ratio = value; }
    }
    internal SymmetricProjection Projection
    {
      get
      { return m_projection; }
    }
    internal MetaDataImage Image
    {
      get
      { return m_image; }
    }
    #endregion Properties 
    #region Methods (3) 
    /// <summary>
    /// An empty extremity has nothing to load or free.
    /// </summary>
    internal void Load()
    {
      if (m_image != null)
        m_image.Load();
    }
    public void Dispose()
    {
      if (m_image != null)
        m_image.Dispose();
    }
    public override string ToString()
    {
      // IsEmpty is checked first, so Image.ImageName is only read when an image exists.
      return string.Format("{0} ({1})" , GetType().Name , IsEmpty ? "Empty" : Image.ImageName);
    }
    #endregion Methods 
  }
  public abstract class MetaData : IMetaData, ICloneable, IDisposable
  {
    #region Fields (1) 
    private StyleTargetTypes m_target;
    #endregion Fields 
    #region Constructors (2) 
    internal MetaData()
    {
      m_target = StyleTargetTypes.NotSpecified;
    }
    /// <summary>
    /// Copies only Target; the copy's preferred-location cache starts empty and is rebuilt on its
    /// first lookup.
    /// </summary>
    internal MetaData( MetaData metaData )
    {
      Target = metaData.Target;
    }
    #endregion Constructors 
    #region Properties (1) 
    public StyleTargetTypes Target
    {
      get { return m_target; }
      set { m_target = value ; }
    }
    #endregion Properties 
    #region Methods (4) 
    public abstract void Load();
    public abstract object Clone();
    public abstract void Dispose();
    /// <summary>
    /// Anchor cache for one gauge type, paired with the type it was built for; null until the first
    /// lookup.
    /// </summary>
    Dictionary<GaugeInnerElement , PointF> m_preferredLocations;
    GaugeType m_preferredLocationsTarget;

    /// <summary>
    /// Builds the cache on the first call, and only the entries for the target of that call are
    /// kept. A later call with a different target rebuilds the cache for that target. An element
    /// with no entry returns PointF.Empty (0,0). A second entry
    /// for the same element under the same target makes Add throw.
    /// </summary>
    internal PointF GetPreferredLocationAnchor(GaugeInnerElement elementId , GaugeType target )
    {
      if (m_preferredLocations == null || m_preferredLocationsTarget != target)
      {
        m_preferredLocations = new Dictionary<GaugeInnerElement , PointF>();
        m_preferredLocationsTarget = target;
        string imageName = ImageNameContainingMetaData;
        // The image state is looked up by the name the subclass supplies, so for a composite part
        // the anchors come from the center image.
        List<PreferredLocationMetaDatum> preferredLocations  = ResourceLibrary.Current.GetImageState(imageName).PreferredLocation.MetaData;
        foreach (PreferredLocationMetaDatum entry in preferredLocations)
        {
          if (target == entry.Target)
            m_preferredLocations.Add(entry.ElementId , entry.Location);
        }
      }
      PointF value;
      m_preferredLocations.TryGetValue(elementId , out value);
      return value;
    }
    internal abstract string ImageNameContainingMetaData { get; }
    #endregion Methods 
  }
  public abstract class MetaDataComposite : MetaData
  {
    #region Fields (3) 
    private MetaDataCompositeExtremity m_left;
    private MetaDataImage m_center;
    private MetaDataCompositeExtremity m_right;
    #endregion Fields 
    #region Constructors (2) 
    /// <summary>
    /// Copies rebuild both sides and the center, so a copy never shares images with its source.
    /// Sides that shared one image get separate images, and EmptyExtremity sides become separate
    /// empty instances.
    /// </summary>
    internal MetaDataComposite( MetaDataComposite metaDataComposite ) : base ( metaDataComposite )
    {
      m_left = new MetaDataCompositeExtremity(metaDataComposite.Left);
      m_right = new MetaDataCompositeExtremity(metaDataComposite.Right);
      m_center = new MetaDataImage(metaDataComposite.Center);
    }
    internal MetaDataComposite( string leftLocation , string centerLocation , string rightLocation , SymmetricProjectionUsage symetry )
    {
      MetaDataImage left = leftLocation == null ? null : new MetaDataImage(leftLocation);
      MetaDataImage right = rightLocation == null ? null :  new MetaDataImage(rightLocation);

      // With UseRightToRenderLeft, both sides hold the same right image object, and the left side
      // is drawn with a vertical projection. UseLeftToRenderRight is the mirror case. In these two
      // cases a null source gives sides with no image rather than EmptyExtremity.
      if (symetry == SymmetricProjectionUsage.UseRightToRenderLeft)
      {
        m_left = new MetaDataCompositeExtremity(right , SymmetricProjection.Vertical);
        m_right = new MetaDataCompositeExtremity(right , SymmetricProjection.None);
      }
      else if (symetry == SymmetricProjectionUsage.UseLeftToRenderRight)
      {
        m_left = new MetaDataCompositeExtremity(left , SymmetricProjection.None) ;
        m_right = new MetaDataCompositeExtremity(left , SymmetricProjection.Vertical);
      }
      else
      {
        // Otherwise each missing side becomes the shared EmptyExtremity.
        m_left = left == null ? MetaDataCompositeExtremity.EmptyExtremity : new MetaDataCompositeExtremity(left);
        m_right = right == null ? MetaDataCompositeExtremity.EmptyExtremity : new MetaDataCompositeExtremity(right);
      }
      // The center image is always created, whatever centerLocation holds.
      m_center = new MetaDataImage(centerLocation);
    }
    #endregion Constructors 
    #region Properties (3) 
    public MetaDataCompositeExtremity Left
    {
      get { return m_left; }
    }
    public MetaDataCompositeExtremity Right
    {
      get { return m_right; }
    }
    internal MetaDataImage Center
    {
      get { return m_center; }
    }
    #endregion Properties 
    #region Methods (6) 
    // Public Methods (2) 
    public override void Dispose()
    {
      Left.Dispose();
      Right.Dispose();
      Center.Dispose();
    }
    public override void Load()
    {
      Left.Load();
      Right.Load();
      Center.Load();
    }
    // Internal Methods (1) 
    internal override string ImageNameContainingMetaData
    {
      // The center image is the one whose image state supplies the preferred locations.
      get { return Center.ImageName ; }
    }
    //Overriden Methods
    public override string ToString()
    {
      return string.Format("{0}" , GetType().Name);
    }
    #endregion Methods 
  }
  public abstract class MetaDataNonComposite : MetaData
  {
    #region Fields (1) 
    private MetaDataImage m_image;
    #endregion Fields 
    #region Constructors (3) 
    /// <summary>
    /// usePenBoudingBox defaults to false.
    /// </summary>
    internal MetaDataNonComposite( string location , Orientation orientation ) : this(location, orientation, false)
    {
    }
    internal MetaDataNonComposite( string location, Orientation orientation, bool usePenBoudingBox)
    {
      m_image = new MetaDataImage(location , orientation, usePenBoudingBox);
    }
    /// <summary>
    /// The copy gets a new MetaDataImage built from the source image.
    /// </summary>
    internal MetaDataNonComposite( MetaDataNonComposite nonCompositeImage ) : base (nonCompositeImage)
    {
      m_image = new MetaDataImage(nonCompositeImage.Image);
    }
    #endregion Constructors 
    #region Properties (1) 
    internal MetaDataImage Image
    {
      get { return m_image; }
    }
    #endregion Properties 
    #region Methods (4) 
    public override void Dispose()
    {
      m_image.Dispose();
    }
    public override void Load()
    {
      Image.Load();
    }
    internal override string ImageNameContainingMetaData
    {
      get { return Image.ImageName; }
    }
    #endregion Methods 
  }
  public abstract class CenteredMetaDataNonComposite : MetaDataNonComposite
  {
    #region Constructors (3) 
    internal CenteredMetaDataNonComposite(  string location, Orientation orientation , bool usePenBoudingBox ) : base(location, orientation, usePenBoudingBox)
    {
    }
    internal CenteredMetaDataNonComposite(  string location, Orientation orientation ) : base(location, orientation)
    {
    }
    internal CenteredMetaDataNonComposite( CenteredMetaDataNonComposite nonCompositeImage ) : base (nonCompositeImage)
    {
    }
    #endregion Constructors 
    #region Properties (2) 
    public PointF Center
    {
      get
      {
        return Image.Center;
      }
      set
      {
        Image.Center = value ;
      }
    }
    public float YCenter
    {
      get
      {
        return Center.Y;
      }
      set
      {
        // PointF is a value type, so Y is changed by assigning a whole new point through Center,
        // keeping X. Example: Center (3,5) with YCenter set to 8 becomes (3,8).
        Center = new PointF(Center.X, value) ;
      }
    }
    #endregion Properties 
  }
}
