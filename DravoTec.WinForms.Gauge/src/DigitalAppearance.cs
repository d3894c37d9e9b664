/*
 * Holds the appearance settings of a digital panel's value display (character style, spacing
 * between characters, transparency of unlit segments, size and layout) and builds the node tree
 * that draws the formatted value. Setters record each value in a PropertyManager, which tracks
 * which properties are set or dirty and drives Save and Load, and then invalidate the gauge. On
 * update, rootNode_Update formats the gauge value and gets a character factory from an adapter
 * chosen by the style's mapping type. It then lays the characters out in one row, scaled to fit
 * the gauge's width and height.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.VectorialEngine;
using SysaVo;
using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;

namespace DravoTec.WinForms.Gauge
{
  [TypeConverter (typeof (ExpandableElementTypeConverter))]
  public class DigitalAppearance :
          BaseElement,
          IPropertyManagerContainer,
          IHasLayout,
          IHitTestTarget,
          IDigitalContainer,
          ISizeable
  {
    /// <summary>
    /// Transparency given to unlit segments or LEDs; the unlit LED factory uses it as the alpha of
    /// its color masks, where lit ones use 255.
    /// </summary>
    private const byte c_defaultOffDigitTransparency = 15;
    /// <summary>
    /// Gap between characters as a fraction of one character width; a value of 0.25 puts each
    /// character 1.25 units after the previous one before scaling.
    /// </summary>
    private const float c_defaultDistanceBetweenSegments = 0.25f;
    /// <summary>
    /// Display width as a fraction of the gauge's physical bounding box width; see AppliedSize.
    /// </summary>
    private const float c_defaultSize = 0.4f;

    /// <summary>
    /// The order must match the PropertyIndex constants, because Save and Load look names up with
    /// PropertyNames[PropertyIndex.X].
    /// </summary>
    private static readonly string[] PropertyNames =
    {
            "OffDigitTransparency",
            "DistanceBetweenSegments",
            "DigitalCharacterStyle",
            "Layout",
            "Size"
        };

    private static readonly DigitalCharacterStyle s_defaultStyle = DigitalCharacterStyle.FourteenSegments02;

    private float m_size;
    private LayerCacheType m_cache = LayerCacheType.Uncompressed;
    private DigitalCharacterStyle m_digitalCharacterStyle;
    private float m_distanceBetweenSegments = c_defaultDistanceBetweenSegments;
    private byte m_offDigitTransparency;
    private LayoutAttributes m_layout;
    /// <summary>
    /// The index array lists 2 and 3, the DigitalCharacterStyle and Layout entries, which are the
    /// two that Save writes with WriteObject.
    /// </summary>
    private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { 2, 3 });
    /// <summary>
    /// Cached adapter, replaced by DigitalAdapter when its kind no longer matches the current
    /// style's mapping type.
    /// </summary>
    private IDigitalAdapter m_adapter;
    readonly DigitalPanel m_gauge;

    /// <summary>
    /// Layout is the only nested property manager owned here, and it is registered under its
    /// PropertyIndex.
    /// </summary>
    private PropertyManager.ContainerCollection GetPropertyManagerContainers()
    {
      var containers = new PropertyManager.ContainerCollection(1);
      containers.Add(m_layout, PropertyIndex.Layout);
      return containers;
    }
    [CLSCompliant(false)]
    protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
    {
      Properties.SaveState(savedPropertyManagers, level, index);
      base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
      GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
    }
    [CLSCompliant(false)]
    protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
    {
      Properties.RestoreFromState(savedPropertyManagers, level, index);
      base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
      GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations);
    }
    /// <summary>
    /// Clears the dirty state here and in the nested Layout manager.
    /// </summary>
    protected override void ResetDirty()
    {
      base.ResetDirty();
      GetPropertyManagerContainers().ResetDirty(ref Properties);
    }
    protected override void MakeSetDirty()
    {
      base.MakeSetDirty();
      GetPropertyManagerContainers().MakeSetDirty(ref Properties);
    }
    [CLSCompliant(false)]
    protected override void Save(IPersistWriter writer)
    {
      base.Save(writer);

      Properties.Save(writer);
      if (Properties.ShouldSerialize(writer, PropertyIndex.OffDigitTransparency))
      {
        writer.Write(PropertyNames[PropertyIndex.OffDigitTransparency], m_offDigitTransparency);
      }
      if (Properties.ShouldSerialize(writer, PropertyIndex.DistanceBetweenSegments))
      {
        writer.Write(PropertyNames[PropertyIndex.DistanceBetweenSegments], m_distanceBetweenSegments);
      }
      writer.WriteObject(PropertyNames[PropertyIndex.DigitalCharacterStyle], m_digitalCharacterStyle, typeof(DigitalCharacterStyle));
      writer.WriteObject(PropertyNames[PropertyIndex.Layout], m_layout, typeof(LayoutAttributes));
      if (Properties.ShouldSerialize(writer, PropertyIndex.Size))
      {
        writer.Write(PropertyNames[PropertyIndex.Size], m_size);
      }
    }

    [CLSCompliant(false)]
    protected override void Load(IPersistReader reader)
    {
      base.Load(reader);

      Properties.Load(reader);
      // True only when neither the DefaultAndFullValues flag nor any flag it contains is set in
      // the reader's style; in that case a property missing from the stream is reset to its
      // default.
      var isFullVersion = (reader.Style & PersistableStyle.DefaultAndFullValues) == PersistableStyle.None;
      var isloaded = false;

      if (Properties.ShouldSerialize(reader, PropertyIndex.OffDigitTransparency))
      {
        byte offDigitTransparency = 0;
        isloaded = reader.Read(PropertyNames[PropertyIndex.OffDigitTransparency], ref offDigitTransparency);
        if (isloaded)
        {
          m_offDigitTransparency = Properties.Set(offDigitTransparency, PropertyIndex.OffDigitTransparency);
        }
      }
      if (isFullVersion && !isloaded)
        ResetOffDigitTransparency();

      // isloaded is cleared before each property so that a result from the previous read cannot
      // suppress the reset below.
      isloaded = false;
      if (Properties.ShouldSerialize(reader, PropertyIndex.DistanceBetweenSegments))
      {
        float distanceBetweenSegments = 0;
        isloaded = reader.Read(PropertyNames[PropertyIndex.DistanceBetweenSegments], ref distanceBetweenSegments);
        if (isloaded)
        {
          m_distanceBetweenSegments = Properties.Set(distanceBetweenSegments, PropertyIndex.DistanceBetweenSegments);
        }
      }
      if (isFullVersion && !isloaded)
        ResetDistanceBetweenSegments();

      isloaded = false;
      if (Properties.ShouldSerialize(reader, PropertyIndex.DigitalCharacterStyle))
      {
        DigitalCharacterStyle digitalCharacterStyle =
                  (DigitalCharacterStyle)
                  reader.ReadObject(PropertyNames[PropertyIndex.DigitalCharacterStyle], m_digitalCharacterStyle, typeof(DigitalCharacterStyle), out isloaded);
        if (isloaded)
        {
          m_digitalCharacterStyle = digitalCharacterStyle;
        }
      }
      // The style is assigned straight to the field here, so it does not pass through
      // Properties.Set and the gauge is not invalidated.
      if (isFullVersion && !isloaded)
      {
        m_digitalCharacterStyle = s_defaultStyle;
      }

      isloaded = false;
      // Layout is only replaced when found and has no default-reset branch.
      if (Properties.ShouldSerialize(reader, PropertyIndex.Layout))
      {
        LayoutAttributes layout =
                  (LayoutAttributes)
                  reader.ReadObject(PropertyNames[PropertyIndex.Layout], m_layout, typeof(LayoutAttributes), out isloaded);
        if (isloaded)
        {
          m_layout = layout;
        }
      }

      var loaded = false;
      if (Properties.ShouldSerialize(reader, PropertyIndex.Size))
      {
        float size = 0;
        loaded = reader.Read(PropertyNames[PropertyIndex.Size], ref size);
        if (loaded)
        {
          m_size = Properties.Set(size, PropertyIndex.Size);
        }
      }
      if (isFullVersion && !loaded)
        ResetSize();
    }

    /// <summary>
    /// Compares against the default style instead of asking Properties, so choosing the default
    /// style again leaves nothing to serialize.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [HiddenAPI]
    public bool ShouldSerializeDigitalCharacterStyle()
    {
      return DigitalCharacterStyle != s_defaultStyle;
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    [HiddenAPI]
    public void ResetDigitalCharacterStyle()
    {
      DigitalCharacterStyle = s_defaultStyle;
    }

    /// <summary>
    /// Designer serialization hook found by name; it reports true only after the property has been
    /// set through Properties.
    /// </summary>
    [Obfuscation(Exclude = true)]
    private Boolean ShouldSerializeOffDigitTransparency()
    {
      return Properties.IsSet(PropertyIndex.OffDigitTransparency);
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetOffDigitTransparency()
    {
      m_offDigitTransparency = Properties.Reset(PropertyIndex.OffDigitTransparency, c_defaultOffDigitTransparency);
      Repaint();
    }

    [Obfuscation(Exclude = true)]
    private Boolean ShouldSerializeDistanceBetweenSegments()
    {
      return Properties.IsSet(PropertyIndex.DistanceBetweenSegments);
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetDistanceBetweenSegments()
    {
      m_distanceBetweenSegments = Properties.Reset(PropertyIndex.DistanceBetweenSegments, c_defaultDistanceBetweenSegments);
      Repaint();
    }

    [Obfuscation(Exclude = true)]
    private Boolean ShouldSerializeSize()
    {
      return Properties.IsSet(PropertyIndex.Size);
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetSize()
    {
      m_size = Properties.Reset(PropertyIndex.Size, c_defaultSize);
      Repaint();
    }

    /// <summary>
    /// Indexes into PropertyNames and the PropertyManager; they must stay aligned with the order of
    /// that array.
    /// </summary>
    private static class PropertyIndex
    {
      public const int
              OffDigitTransparency = 0,
              DistanceBetweenSegments = 1,
              DigitalCharacterStyle = 2,
              Layout = 3,
              Size = 4;
    }

    [DefaultValue (LayerCacheType.Uncompressed)]
    public override LayerCacheType LayerCacheType
    {
      get { return m_cache; }
      set { m_cache = value; }
    }

    /// <summary>
    /// Starts with every property at its default; m_distanceBetweenSegments already has its default
    /// from the field initializer.
    /// </summary>
    internal DigitalAppearance (DigitalPanel gauge)
    {
      m_gauge = gauge;
      m_size = c_defaultSize;
      m_offDigitTransparency = c_defaultOffDigitTransparency;
      m_layout = new LayoutAttributes (this, false);
      m_digitalCharacterStyle = s_defaultStyle;
    }

    /// <summary>
    /// Valid range 0 to 255; 0 makes the LED factory skip unlit LEDs entirely.
    /// </summary>
    [NotifyParentProperty(true)]
    [DefaultValue(c_defaultOffDigitTransparency)]
    [EldevexDescription("DigitalAppearance.OffDigitTransparency")]
    [Editor ("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof (System.Drawing.Design.UITypeEditor))]
    [Percentage(0, 255, 0)]
    public byte OffDigitTransparency
    {
      get { return m_offDigitTransparency; }
      set
      {
        m_offDigitTransparency = Properties.Set(value, PropertyIndex.OffDigitTransparency);
        InvalidateGauge();
      }
    }
    [DefaultValue(c_defaultDistanceBetweenSegments)]
    [Percentage(0, 2)]
    [NotifyParentProperty(true)]
    [Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
    public float DistanceBetweenSegments
    {
      get { return m_distanceBetweenSegments; }
      set
      {
        // Zero is accepted, which places characters edge to edge; only negative values are
        // rejected.
        if (value < 0)
        {
          throw new ArgumentException("The distance should be greater than zero.");
        }
        m_distanceBetweenSegments = Properties.Set(value, PropertyIndex.DistanceBetweenSegments);
        InvalidateGauge();
      }
    }

    private void Repaint()
    {
      InvalidateGauge();
    }

    /// <summary>
    /// Looks up the style's metadata in the current resource library each time it is called.
    /// </summary>
    internal MetaDataDigitalCharacter GetLibraryItem()
    {
      return ResourceLibrary.Current.GetDigitalCharacter(DigitalCharacterStyle);
    }

    [EldevexCategory(EldevexCategoryType.Appearance)]
    [EldevexDescription("DigitalAppearance.Style")]
    [Editor("DravoTec.Designer.Gauge.StyleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
        [NotifyParentProperty(true)]
    public DigitalCharacterStyle DigitalCharacterStyle
    {
      get
      {
        return m_digitalCharacterStyle;
      }
      set
      {
        m_digitalCharacterStyle = Properties.Set(value, PropertyIndex.DigitalCharacterStyle);
        InvalidateGauge();
      }
    }
    /// <summary>
    /// If the style's mapping is Led and the cached adapter is not a LedAdapter, a new LedAdapter
    /// is created; otherwise, if the cache is not a SegmentAdapter, a SegmentAdapter is created. An
    /// adapter that already matches is reused.
    /// </summary>
    private IDigitalAdapter DigitalAdapter
    {
      get
      {
        if ((m_adapter == null) || !(m_adapter is LedAdapter))
        {
          if (GetLibraryItem().Mapping == DigitalMappingType.Led)
          {
            m_adapter = new LedAdapter(this);
          }
        }
        if ((m_adapter == null) || !(m_adapter is SegmentAdapter))
        {
          if (GetLibraryItem().Mapping != DigitalMappingType.Led)
          {
            m_adapter = new SegmentAdapter(this);
          }
        }
        return m_adapter;
      }
    }

    [Obsolete("Property Style is obsolete. Use DigitalCharacterStyle instead.")]
    [Browsable(false)]
    public DigitalCharacterStyle Style
    {
      get { return DigitalCharacterStyle; }
      set { DigitalCharacterStyle = value; }
    }

    /// <summary>
    /// Returns false so the obsolete alias is never written; the value persists through
    /// DigitalCharacterStyle.
    /// </summary>
    [Obfuscation(Exclude = true)]
    private Boolean ShouldSerializeStyle()
    {
      return false;
    }

    /// <summary>
    /// Per-character on/off table for the current style's mapping type; SupportCharacter and the
    /// LED factory index it by character.
    /// </summary>
    internal DigitalMapping Mapping
    {
      get { return ResourceLibrary.Current.GetDigitalMapping(GetLibraryItem().Mapping); }
    }

    internal override BaseGauge RelatedGauge
    {
      get { return m_gauge; }
    }

    internal override PaletteMappingTarget PaletteTarget
    {
      get
      {
        return PaletteMappingTarget.NumericalCharacter;
      }
    }

    [EldevexCategory(EldevexCategoryType.Layout)]
    [EldevexDescription("DigitalAppearance.Layout")]
    [NotifyParentProperty(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public LayoutAttributes Layout
    {
      get
      {
        return m_layout;
      }
    }

    #region ISizeable Members

    [EldevexDescription("DigitalAppearance.Size")]
    [DefaultValue(c_defaultSize)]
    [Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
    [Percentage(0.1f, 1.0f)]
    [NotifyParentProperty(true)]
    public float Size
    {
      get
      {
        return m_size;
      }
      set
      {
        // Zero and negative sizes are rejected.
        if (value <= 0)
        {
          throw new ArgumentException("The length should be greater than zero.");
        }
        m_size = Properties.Set(value, PropertyIndex.Size);
        InvalidateGauge();
      }
    }

    /// <summary>
    /// Converts the relative Size into physical width; for example 0.4 times a box width of 200
    /// gives 80.
    /// </summary>
    private float AppliedSize
    {
      get
      {
        return Size * RelatedGauge.RenderingSystem.PhysicalBoundingBox.Width;
      }
    }

    #endregion

    /// <summary>
    /// Rebuilds the node tree from scratch on each update; it stays empty when the panel is hidden
    /// or the formatted value is an empty string.
    /// </summary>
    internal override void rootNode_Update(object sender, UpdateEventArgs e)
    {
      RootNode.Items.Clear();
      if (!Visible)
        return;
      var str = m_gauge.FormatValue(m_gauge.Value, m_gauge.ValuePadding);
      if (str == string.Empty)
        return;

      var factory = DigitalAdapter.CreateFactory();
      {
        // Only non-separator characters take a full cell; separators are drawn in the gaps between
        // cells.
        var characterNumber = 0;
        foreach (var c in str)
        {
          if (!DigitalAdapter.IsSeparatorCharacter(c))
          {
            characterNumber++;
          }
        }
        // Total width in character units; for 3 characters and a distance of 0.25 this is 3 + 0.25
        // * 2 = 3.5.
        var relativeWidth = (characterNumber + DistanceBetweenSegments * (characterNumber - 1));
        RelatedGauge.RenderingSystem.ToSystemPoint(Layout.AnchorPoint);

        var digitalWidth = RelatedGauge.RenderingSystem.ToSystemWidth(AppliedSize);
        // Caps the width so the text is no taller than the user bounding box. With ratio 1.5,
        // relativeWidth 3.5 and a height of 100, the width becomes 100 * 3.5 / 1.5 ≈ 233.3.
        if (factory.HeightByWidthRatio * (digitalWidth / relativeWidth) > RelatedGauge.RenderingSystem.UserBoundingBox.Height)
        {
          digitalWidth = RelatedGauge.RenderingSystem.UserBoundingBox.Height * relativeWidth / factory.HeightByWidthRatio;
        }
        // Scale of one character unit in system coordinates.
        var delta = digitalWidth / relativeWidth;

        var valueNode = new GraphicalNode();
        RootNode.Items.Add(valueNode);

        var x = 0f;
        foreach (var c in str)
        {
          // A separator does not advance x and is centered in the previous gap; with a distance of
          // 0.25 and x = 2.5 it sits at 2.375.
          if (DigitalAdapter.IsSeparatorCharacter(c))
          {
            var charactereBase = factory.CreateCharacterSeparator(c);
            charactereBase.Offset = new PointF(x - DistanceBetweenSegments / 2, 0);
            valueNode.Items.Add(charactereBase);
          }
          else
          {
            var charactereBase = factory.CreateCharacter(c);
            charactereBase.Offset = new PointF(x, 0);
            valueNode.Items.Add(charactereBase);
            // Each character moves x by one cell plus the gap, so characters start at 0, 1.25, 2.5
            // when the distance is 0.25.
            x++;
            x += DistanceBetweenSegments;
          }
        }

        // Scales the row from character units to system units, then shifts it up by its full
        // height.
        valueNode.Size = delta;
        valueNode.Offset = new PointF(0, -factory.HeightByWidthRatio * delta);
        // The aligner positions the block of size digitalWidth by text height according to this
        // element's layout.
        var aligner = new Aligner(
            this,
            new SizeF(digitalWidth, factory.HeightByWidthRatio * delta),
            PointF.Empty);
        RootNode.Offset = aligner.ComputeLocation();
      }
    }

    #region IDigitalContainer Members

    CharacterSets 
      IDigitalContainer . SupportedCharacterSet 
    {
      get 
      { 
        return DigitalAdapter . SupportedCharacterSet ; 
      }
    }

    /// <summary>
    /// A character is supported when the mapping has an entry for it or when the adapter treats it
    /// as a separator.
    /// </summary>
    bool IDigitalContainer.SupportCharacter(char c)
    {
      return (Mapping[c] != null) || DigitalAdapter.IsSeparatorCharacter(c);
    }

    #endregion
  }
}
