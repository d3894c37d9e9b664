using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;

using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Tree.Processing;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
  #region Title Class

  /// <summary>
  /// Represents a title.
  /// </summary>
  [DefaultProperty ( "Text" )]
  public sealed class Title : Annotation, IHasGaugeFont, IColorable, IHitTestTarget, IGaugeServiceProviderContainer,
    /* Hidden API of base classes: */ IViewable, IPropertyManagerContainer
  {
    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="Title"/> class.
    /// </summary>
    public Title ()
      : this ( c_defaultText )
    {
    } // Title

    /// <summary>
    /// Initializes a new instance of the <see cref="Title"/> class and sets the title text.
    /// </summary>
    /// <param name="text">The text of the title.</param>
    /// <exception cref="ArgumentNullException">text == null.</exception>
    public Title ( string text )
      : this ( text, Color.Empty )
    {
    } // Title

    /// <summary>
    /// Initializes a new instance of the <see cref="Title"/> class and sets the label text and label color.
    /// </summary>
    /// <param name="text">The text of the title.</param>
    /// <param name="color">The color of the title.</param>    
    public Title ( string text, Color color )
    {
      // Text goes through the setter, so a null text throws ArgumentNullException here before
      // Color or the tooltip are set.
      Text = text;
      // Color.Empty is kept as the "use palette" marker; the Color getter then returns the gauge's
      // label palette color once a gauge is attached.
      Color = color;
      m_toolTip = c_defaultToolTip;
    } // Title

    #endregion

    #region Object redefinitions

    /// <summary>
    /// Retrieves a string representation of the title.
    /// </summary>
    public override string ToString ()
    {
      // Both null and empty text print as "<Empty>", so a new default title shows as "Title
      // (<Empty>)".
      return string.Format ( "{0} ({1})", GetType ().Name, Text == null || Text == string.Empty ? "<Empty>" : Text );
    } // string

    #endregion

    #region Implementation

    #region IHitTestTarget Members

    string IHitTestTarget.ToolTip
    {
      get
      {
        return m_toolTip;
      } // get

      set
      {
        // The tooltip is never null, so DisplayedToolTip and the leaf's empty-string check can
        // compare it without a null test.
        if (value == null)
          throw new ArgumentNullException ();

        m_toolTip = value;
      } // set
    } // ToolTip

    string IHitTestTarget.DisplayedToolTip
    {
      get
      {
        return GaugeUtils.DisplayedToolTip ( this );
      } // get
    } // DisplayedToolTip

    #endregion

    internal override GaugeInnerElement InnerElementType
    {
      get
      {
        return GaugeInnerElement.Title;
      } // get
    } // InnerElementType    

    internal override void rootNode_Update ( object sender, UpdateEventArgs e )
    {
      // The root is cleared first so a hidden or empty title leaves no stale leaf from the last
      // update.
      RootNode.Items.Clear ();

      // Nothing is added for an empty title, and the base update is skipped too; CreateAligner
      // reads Items[0], so it must not run for such a title.
      if ( !Visible || Text == string.Empty )
        return;

      // The measured size is taken once here and cached in the adapter, so later size reads don't
      // measure again.
      TitleTextLeafAdapter adapter = new TitleTextLeafAdapter ( this, e.MesureString ( Text, Font ) );
      TextLeaf leaf = new TextLeaf ( this, adapter );
      // The reference length is the gauge's width when horizontal and its height otherwise.
      float rw = RelatedGauge.RenderingSystem.Orientation == Customization.Orientation.Horizontal ? RelatedGauge.Width : RelatedGauge.Height;
      // A fixed-size font scales by 1 / reference length so its text keeps its measured size; for
      // example a 200 pixel wide gauge gives a leaf size of 0.005. Other fonts follow the
      // rendering system's font factor.
      leaf.Size = leaf.Adapter.Font.Size == GaugeFontSize.Fixed ? 1.0f / rw : RelatedGauge.RenderingSystem.FontFactorSize;
      RootNode.Items.Add ( leaf );
      base.rootNode_Update ( sender, e );
    } // rootNode_Update

    internal override Aligner CreateAligner ( UpdateEventArgs e )
    {
      // Assumes rootNode_Update left exactly one TextLeaf at index 0; it throws if the title was
      // hidden or empty.
      TextLeaf leaf = (TextLeaf) RootNode.Items[0];
      // The aligned box is the cached text size times the leaf scale, placed with no offset.
      return new Aligner ( this, new SizeF ( leaf.Adapter.DisplayedTextSize.Width * leaf.Size, leaf.Adapter.DisplayedTextSize.Height * leaf.Size ), PointF.Empty );
    } // CreateAligner

    #endregion

    #region Classes

    /// <summary>
    /// Bridges a Title to a TextLeaf. Font, color and text are read live from the title, but the
    /// size stays the one measured when the adapter was built.
    /// </summary>
    private class TitleTextLeafAdapter : ITextLeafAdapter
    {
      #region Constructor

      public TitleTextLeafAdapter ( Title title, SizeF cachedTitleSize )
      {
        m_title = title;
        m_cachedTitleSize = cachedTitleSize;
      } // TitleTextLeafAdapter

      #endregion

      #region Implementation

      #region ITextLeafAdapter Members

      GaugeFont ITextLeafAdapter.Font
      {
        get
        {
          return m_title.Font;
        } // get	
      }

      Color ITextLeafAdapter.FontColor
      {
        get
        {
          return m_title.Color;
        } // get	
      }

      string ITextLeafAdapter.DisplayedText
      {
        get
        {
          return m_title.DisplayedText;
        } // get	
      }

      StringAlignment ITextLeafAdapter.Alignment
      {
        get
        {
          // Text is always drawn from the near edge on both axes.
          return StringAlignment.Near;
        } // get	
      }

      StringAlignment ITextLeafAdapter.LineAlignment
      {
        get
        {
          return StringAlignment.Near;
        } // get	
      }

      SizeF ITextLeafAdapter.DisplayedTextSize
      {
        get
        {
          return m_cachedTitleSize;
        } // get	
      }

      #endregion

      #endregion

      #region Fields

      private Title m_title;
      private SizeF m_cachedTitleSize;

      #endregion
    } // Class TitleTextLeafAdapter

    #endregion

    #region PropertyManager

    // MEMO: Put all properties in PropertyNames and PropertyIndex.
    private static readonly string[] PropertyNames = { "Text", "Font", "Color" };

    /// <summary>
    /// Tracks which of the three properties were set by the user; that state drives serialization
    /// and the Reset methods. The PropertyIndex values must match the order of PropertyNames.
    /// </summary>
    private PropertyManager Properties = new PropertyManager ( PropertyNames, new int[0] );

    private static class PropertyIndex
    {
      public const int Text = 0;
      public const int Font = 1;
      public const int Color = 2;
    } // Class PropertyIndex

    #endregion

    #region Properties

    /// <summary>
    /// Sets or gets the text associated with this title.
    /// </summary>
    [EldevexDescription ( "Title.Text" )]
    [EldevexCategory ( EldevexCategoryType.Behavior )]
    [DefaultValue ( c_defaultText )]
    [Editor ( "DravoTec.Designer.Gauge.ToolTipEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof ( UITypeEditor ) )]
    public string Text
    {
      get
      {
        return m_text;
      } // get
      set
      {
        if (value == null)
          throw new ArgumentNullException ();

        // Properties.Set records the property as user-set and returns the value to store.
        m_text = Properties.Set ( value, PropertyIndex.Text );
        InvalidateGauge ();
      } // set
    } // Text

    /// <summary>
    /// Retrieves the displayed text of the title. This property takes placeholders (macros)
    /// into consideration.
    /// </summary>
    [DesignerSerializationVisibility ( DesignerSerializationVisibility.Hidden )]
    [Browsable ( false )]
    public string DisplayedText
    {
      get
      {
        // Macros are expanded on every read, so the displayed text can change while Text stays the
        // same.
        MacroProcessor processor = new MacroProcessor ( this );
        return processor.Replace ();
      } // get
    } // DisplayedText

    /// <summary>
    /// Sets or gets the font of that title.
    /// </summary>
    [EldevexDescription ( "Title.Font" )]
    [EldevexCategory ( EldevexCategoryType.Appearance )]
    public GaugeFont Font
    {
      get
      {
        // The fallback order is this title's own font, then the gauge's font, then the library
        // default.
        if (m_font != null)
          return m_font;

        if (RelatedGauge != null)
          return RelatedGauge.Font;

        return GaugeFont.DefaultFont;
      } // get
      set
      {
        // The previous own font is disposed before it is replaced. Assigning the same instance
        // again keeps it undisposed.
        if (m_font != null && !object.ReferenceEquals ( m_font, value ))
          m_font.Dispose ();

        // A null value clears the own font, and the getter then falls back to the inherited font.
        m_font = Properties.Set ( value, PropertyIndex.Font );
        InvalidateGauge ();
      } // set
    } // Font

    private void Repaint ()
    {
      InvalidateGauge ();
    } // Repaint

    /// <summary>
    /// Gets or sets the color to use to render the label.
    /// </summary>
    [EldevexDescription ( "Title.Color" )]
    [EldevexCategory ( EldevexCategoryType.Appearance )]
    [TypeConverter ( typeof ( AutoColorTypeConverter ) )]
    public Color Color
    {
      get
      {
        // An empty color means "use palette". With no gauge attached, the getter returns
        // Color.Empty itself.
        if (m_color == Color.Empty && RelatedGauge != null)
          return RelatedGauge.GetPaletteColor ( Customization.PaletteMappingTarget.Label );

        return m_color;
      } // get
      set
      {
        m_color = Properties.Set ( value, PropertyIndex.Color );
        InvalidateGauge ();
      } // set
    } // Color

    /// <summary>
    /// Returns whether or not the current color is set to palette color.
    /// </summary>
    [EditorBrowsable ( EditorBrowsableState.Never )]
		[HiddenAPI]
    public bool IsPaletteColor ()
    {
      return m_color == Color.Empty;
    } // IsPaletteColor

    #region IColorable Members

    byte IColorable.AlphaTransparency
    {
      get
      {
        // Alpha comes from the resolved color, so a palette color supplies its own transparency.
        return Color.A;
      } // get
    } // AlphaTransparency

    Color IColorable.AppliedColor
    {
      get
      {
        return Color;
      } // get
    } // AppliedColor

    #endregion

    #endregion

    #region PropertyManager implementations

    private PropertyManager.ContainerCollection GetPropertyManagerContainers ()
    {
			// The font is the only nested property container, and it is registered at slot 1; slot
			// 0 is used by the base class in the calls below.
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection ( 1 );
			containers.Add ( m_font, 1 );
      return containers;
    } // GetPropertyManagerContainers

    #region IPropertyManagerContainer Members

    [CLSCompliant ( false )]
    protected override void ResolveNestedProperties ( BinaryWriter savedPropertyManagers, int level, int index,
      bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty )
    {
      // Save order is this title's state at this level, then the base at level + 1 slot 0, then
      // the font at level + 1 slot 1. RestorePropertyManagers must read them back in the same
      // order.
      Properties.SaveState ( savedPropertyManagers, level, index );
      base.ResolveNestedProperties ( savedPropertyManagers, level + 1, 0,
        reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty );

      GetPropertyManagerContainers ().ResolveNestedProperties ( ref Properties,
        savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty );
    } // ResolveNestedProperties

    [CLSCompliant ( false )]
    protected override void RestorePropertyManagers ( BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations )
    {
      // Restores in exactly the order ResolveNestedProperties wrote: own state, then the base,
      // then the font.
      Properties.RestoreFromState ( savedPropertyManagers, level, index );
      base.RestorePropertyManagers ( savedPropertyManagers, level + 1, 0, reverseOperations );

      GetPropertyManagerContainers ().RestorePropertyManagers ( ref Properties, savedPropertyManagers,
        level + 1, 1, reverseOperations );
    } // RestorePropertyManagers

    protected override void ResetDirty ()
    {
      base.ResetDirty ();
      GetPropertyManagerContainers ().ResetDirty ( ref Properties );
    } // ResetDirty

    protected override void MakeSetDirty ()
    {
      base.MakeSetDirty ();
      GetPropertyManagerContainers ().MakeSetDirty ( ref Properties );
    } // MakeSetDirty

    #endregion

    #endregion

    #region Persistence

    [CLSCompliant ( false )]
    protected override void Save ( IPersistWriter writer )
    {
      base.Save ( writer );

      // The set/dirty state is written before the values, so Load can call ShouldSerialize on the
      // same state.
      Properties.Save ( writer );

      PersistableStyle style = writer.Style;
   
      if (Properties.ShouldSerialize ( writer, PropertyIndex.Text ))
        writer.Write ( "Text", m_text );

      if (Properties.ShouldSerialize ( writer, PropertyIndex.Font ))
        writer.WriteObject ( "Font", m_font, typeof ( GaugeFont ) );

      if (Properties.ShouldSerialize ( writer, PropertyIndex.Color ))
        writer.Write ( "Color", m_color );
    } // Save

    [CLSCompliant ( false )]
    protected override void Load ( IPersistReader reader )
    {
      base.Load ( reader );

      Properties.Load ( reader );

      PersistableStyle style = reader.Style;

      // When bit 0 of the style is clear, any property not found in the stream is reset to its
      // default instead of keeping its current value.
      bool isDefaultSerialize = ( (int) style & 1 ) == 0;
      bool loaded = false;

      if (Properties.ShouldSerialize ( reader, PropertyIndex.Text ))
      {
        string text = null;
        loaded = reader.Read ( "Text", ref text );

        if (loaded)
          m_text = Properties.Set ( text, PropertyIndex.Text );
      }
      if (isDefaultSerialize && !loaded)
        ResetText ();

      // The flag is cleared before each property so one property's result doesn't decide another's
      // reset.
      loaded = false;
      if (Properties.ShouldSerialize ( reader, PropertyIndex.Font ))
      {
        // The current font is passed to the reader as the existing instance.
        GaugeFont font = (GaugeFont) reader.ReadObject ( "Font", m_font, typeof ( GaugeFont ), out loaded );

        if (loaded)
          m_font = Properties.Set ( font, PropertyIndex.Font );
      }
      if (isDefaultSerialize && !loaded)
        m_font = Properties.Reset<GaugeFont> ( PropertyIndex.Font, null );

      loaded = false;
      if (Properties.ShouldSerialize ( reader, PropertyIndex.Color ))
      {
        // An empty Color, the palette marker, is used when nothing is read.
        Color color = new Color ();
        loaded = reader.Read ( "Color", ref color );

        if (loaded)
          m_color = Properties.Set ( color, PropertyIndex.Color );
      }
      if (isDefaultSerialize && !loaded)
        ResetColor ();
    } // Load

    #region ShouldSerialize Methods

    /// <summary>
    /// Kept by name because the designer finds ShouldSerialize methods by reflection. The font has
    /// no such method here.
    /// </summary>
    [Obfuscation ( Exclude = true )]
    private bool ShouldSerializeText ()
    {
      return Properties.IsSet ( PropertyIndex.Text );
    } // ShouldSerializeText

    [Obfuscation ( Exclude = true )]
    private bool ShouldSerializeColor ()
    {
      return Properties.IsSet ( PropertyIndex.Color );
    } // ShouldSerializeColor

    #endregion

    #region ResetMethods
    /// <summary>
    /// Resets <see cref="Text">Text</see> to its default (initial) value.
    /// </summary>
    [EditorBrowsable ( EditorBrowsableState.Never )]
    public void ResetText ()
    {
      // The default text is the empty string, so after a reset the title draws nothing.
      m_text = Properties.Reset ( PropertyIndex.Text, c_defaultText );
      Repaint ();
    } // ResetText

    /// <summary>
    /// Resets <see cref="Color">Color</see> to its default (initial) value.
    /// </summary>
    [EditorBrowsable ( EditorBrowsableState.Never )]
    public void ResetColor ()
    {
      // Resetting to Color.Empty puts the title back on the palette color.
      m_color = Properties.Reset ( PropertyIndex.Color, Color.Empty );
      Repaint ();
    } // ResetColor
    #endregion

    #endregion

    #region Fields

    private const string c_defaultToolTip = "";
    private const string c_defaultText = "";

    private string m_toolTip;
    private string m_text;
    private GaugeFont m_font;
    private Color m_color;

    #endregion
  } // Class Title

  #endregion

  #region TitleCollection Class

  /// <summary>
  /// Represents a collection of titles.
  /// </summary>
  [Editor ( "DravoTec.Designer.Gauge.TitleCollectionEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof ( UITypeEditor ) )]
  public sealed class TitleCollection : BaseGaugeElementCollection
  {
    /// <summary>
    /// Internal, so only a gauge creates the collection and hands itself to the base.
    /// </summary>
    internal TitleCollection ( BaseGauge gauge )
      : base ( gauge )
    {
    } // TitleCollection

    /// <summary>
    /// Gets the <see cref="DravoTec.WinForms.Gauge.Title">title</see> at the specified index.
    /// </summary>
    [NotifyParentProperty ( true )]
    public Title this[int index]
    {
      get
      {
        return (Title) List[index];
      } // get
    } // this

    /// <summary>
    /// Removes the specified <see cref="DravoTec.WinForms.Gauge.Title">title</see> from collection.
    /// </summary>
    /// <param name="title">The title.</param>
    public void Remove ( Title title )
    {
      base.Remove ( title );
    } // Remove

    /// <summary>
    /// Returns the zero-based index of the specified <see cref="DravoTec.WinForms.Gauge.Title">title</see> .
    /// </summary>
    /// <param name="title">The title.</param>
    public int IndexOf ( Title title )
    {
      return base.IndexOf ( title );
    } // IndexOf

    /// <summary>
    /// Adds the specified <see cref="DravoTec.WinForms.Gauge.Title">title</see> to the collection.
    /// </summary>
    /// <param name="title">The title.</param>
    /// <returns>The index of the title added. -1 if the title could not be added.</returns>
    public int Add ( Title title )
    {
      return base.Add ( title );
    } // Add

    /// <summary>
    /// Inserts the specified <see cref="DravoTec.WinForms.Gauge.Title">title</see> at the specified index.
    /// </summary>
    /// <param name="index">The index.</param>
    /// <param name="title">The title.</param>
    public void Insert ( int index, Title title )
    {
      base.Insert ( index, title );
    } // Insert

    /// <summary>
    /// Adds a range of <see cref="DravoTec.WinForms.Gauge.Title">titles</see> to the collection.
    /// </summary>
    /// <param name="titles">The titles.</param>
    public void AddRange ( Title[] titles )
    {
      // Titles are added one by one, so each goes through Add's checks; a null array throws.
      foreach (Title title in titles)
        Add ( title );
    } // AddRange

    /// <summary>
    /// Returns whether the collection contains a specific <see cref="DravoTec.WinForms.Gauge.Title">title</see> .
    /// </summary>
    /// <param name="title">The title.</param>
    public bool Contains ( Title title )
    {
      return base.Contains ( title );
    } // Contains
  } // Class TitleCollection

  #endregion
} // Namespace DravoTec.WinForms.Gauge
