/*
 * Base for gauge elements that carry a color, a transparency and a tooltip and serve as hit-test
 * targets. Its three own properties are tracked by a PropertyManager indexed by PropertyIndex,
 * which records which ones were explicitly set and drives serialization and reset. The effective
 * color is resolved at read time: an explicitly set color wins, otherwise a linked IColorable,
 * otherwise the related gauge's palette, and AppliedColor combines the result with
 * ColorTransparency as alpha. Setters invalidate the gauge, and the Save, Load and state hooks
 * call the base class before handling this class's properties.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;

using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.HitDetection;

using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
  [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
  public abstract class BaseColorable : BaseViewable, IColorable, IHitTestTarget
  {
    #region Construction

    /// <summary>
    /// Positions in PropertyNames; each constant must equal the index of its name in that array.
    /// </summary>
    private static class PropertyIndex
    {
      public const int ToolTip = 0;
      public const int Color = 1;
      public const int ColorTransparency = 2;
    }

    /// <summary>
    /// Tracks set and dirty state for this class's properties only; base and derived classes keep
    /// their own managers, told apart by the level argument in the state hooks.
    /// </summary>
    SysaVo.WinForms.Internal.PropertyManager Properties = new PropertyManager(PropertyNames);
    private static readonly string[] PropertyNames = 
    {
      "ToolTip",
      "Color",
      "ColorTransparency"
    };
    const byte c_defaultTransparency = 255;
    /// <summary>
    /// A non-empty color goes through the Color setter, so it is recorded as explicitly set and its
    /// alpha becomes the transparency; with Color.Empty nothing is marked set and the transparency
    /// starts at 255.
    /// </summary>
    internal BaseColorable(Color color)
    {
      if (color != Color.Empty) {
        
        Color = color;
        m_transparency = color.A;

      } else
        m_transparency = c_defaultTransparency;
    }

    internal BaseColorable()
      : this(Color.Empty)
    {
    }
    #endregion

        
    #region Tooltip

    string IHitTestTarget.ToolTip
    {
      get
      {
        return ToolTip;
      }
      set
      {
        ToolTip = value;
      }
    }

    string ToolTip
    {
      get
      {
        // The lambda supplies the fallback value: DefaultToolTip, or an empty string if that is
        // null.
        return Properties.Get(m_toolTip, PropertyIndex.ToolTip,
          () => {return DefaultToolTip == null ? String.Empty : DefaultToolTip;}
          );
      }
      set
      {
        m_toolTip = Properties.Set(value, PropertyIndex.ToolTip);

      }
    }

    string IHitTestTarget.DisplayedToolTip
    {
      get
      {
        return GaugeUtils.DisplayedToolTip(this);
      }
    }

    /// <summary>
    /// Derived classes override this to give the tooltip used when none was set.
    /// </summary>
    protected virtual string DefaultToolTip
    {
      get { return String.Empty; }
    }

    string m_toolTip;
    #endregion

    #region Color

    /// <summary>
    /// Gets or sets the color of this element to the specified value. Note that you need to specify 
    /// the color at full opacity, i.e. <see cref="ColorTransparency"/>=255. Once you specified RGB color value, you
    /// can specify color transparency through the <see cref="ColorTransparency"/> attribute.
    /// </summary>
    [TypeConverter(typeof(AutoColorTypeConverter))]
    [NotifyParentProperty(true)]
    [EldevexCategory(EldevexCategoryType.Appearance)]
    [EldevexDescription("BaseColorable.Color")]
    public Color Color
    {
      get
      {
        // Resolution order: a linked color applies while this element has no explicitly set Color;
        // next the palette color, when no own color is stored and a gauge is attached; otherwise
        // the stored color, which may be Color.Empty.
        if (IsLinkedColor())
          return ColorableLink.Color;
        if (IsPaletteColor() && RelatedGauge != null)
          return RelatedGauge.GetPaletteColor(PaletteTarget);
        return m_color;
      }
      set
      {
        // A non-empty color also copies its alpha into ColorTransparency, e.g. Color.FromArgb(128,
        // 255, 0, 0) leaves the transparency at 128; setting Color.Empty resets the transparency
        // to 255 instead.
        m_color = Properties.Set(value, PropertyIndex.Color);
        if (!value.IsEmpty)
          this.ColorTransparency = value.A;
        else
          m_transparency = Properties.Reset(PropertyIndex.ColorTransparency, c_defaultTransparency);
        InvalidateGauge();
      }
    }

    Color IColorable.AppliedColor
    {
			get { return AppliedColorImpl; }
    }

		/// <summary>
		/// Replaces the alpha of the resolved Color with ColorTransparency, e.g. Color red and
		/// transparency 64 give ARGB (64, 255, 0, 0).
		/// </summary>
		internal virtual Color AppliedColorImpl
		{
			get { return Color.FromArgb(this.ColorTransparency, this.Color); }
		}

    byte IColorable.AlphaTransparency
    {
      get
      {
        // With the base AppliedColorImpl this equals ColorTransparency; an override of
        // AppliedColorImpl can yield another alpha.
        return ((IColorable)this).AppliedColor.A;
      }
    }


    /// <summary>
    /// Gets or sets the transparency (alpha value) of the color of this gauge element.
    /// </summary>
      [NotifyParentProperty(true)]
      [Browsable(true)]
      [Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
      [Percentage(0, ALPHA_MAX_VALUE, 0)]
      [EldevexCategory(EldevexCategoryType.Appearance)]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [DefaultValue(c_defaultTransparency)]
      public byte ColorTransparency
      {
        get
        {
          return m_transparency;
        }
        set
        {
          // Leaves Color untouched, so a later Color assignment overwrites this transparency with
          // that color's alpha.
          m_transparency = Properties.Set(value, PropertyIndex.ColorTransparency);
          InvalidateGauge();
        }
      }

    /// <summary>
    /// Upper bound of the Percentage attribute on ColorTransparency, the largest byte alpha.
    /// </summary>
    const float ALPHA_MAX_VALUE = 255;


    [EditorBrowsable(EditorBrowsableState.Never)]
    [HiddenAPI]
    public bool IsPaletteColor()
    {
      // True only when no link applies, no own color is stored and the palette target is defined;
      // the default PaletteTarget is Default, so an uncolored, unlinked element uses the palette.
      return !IsLinkedColor() && (m_color == Color.Empty) &&
        PaletteTarget != PaletteMappingTarget.NotDefined;
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    [HiddenAPI]
    public bool IsLinkedColor()
    {
      // Explicitly setting Color breaks the link: the link is followed only while the Color
      // property is not set.
      return ColorableLink != null && !Properties.IsSet(PropertyIndex.Color);
    }

    /// <summary>
    /// Null here, so an element of this class alone is never linked; derived classes can supply a
    /// link.
    /// </summary>
    internal virtual IColorable ColorableLink
    {
      get { return null;}
    }

    internal virtual PaletteMappingTarget PaletteTarget
    {
      get { return PaletteMappingTarget.Default; }
    }

    Color m_color = Color.Empty;
    byte m_transparency;
    #endregion //Color

    #region serialization

    private void Repaint()
    {
      InvalidateGauge();
    }

    private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
    {
      return null;
    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
    protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
    {
      // Saves this class's state at the given level and index, then lets the base save at level +
      // 1; RestorePropertyManagers walks the same levels in the same order, so the two must stay
      // paired.
      Properties.SaveState(savedPropertyManagers, level, index);
      base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0 /*index*/, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
      // The out flags report whether any property on this level or below is set or dirty.
      isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
      isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
    protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
    {
      Properties.RestoreFromState(savedPropertyManagers, level, index);
      base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0 /*index*/, reverseOperations);
    }

    protected override void ResetDirty()
    {
      base.ResetDirty();
      Properties.ResetDirty();
    }

    protected override void MakeSetDirty()
    {
      base.MakeSetDirty();
      Properties.MakeSetDirty();
    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
    protected override void Save(SysaVo.WinForms.Internal.IPersistWriter writer)
    {
      // Base properties are written first; own properties follow, each only when ShouldSerialize
      // allows it, and the raw fields are written, so a linked or palette color is not stored.
      base.Save(writer);
      bool skipOwnProperties = false;
      if (skipOwnProperties)
        return;

      this.Properties.Save(writer);

      PersistableStyle persistStyle = writer.Style;

      if (Properties.ShouldSerialize(writer, PropertyIndex.ToolTip))
        writer.Write("ToolTip", this.m_toolTip);
      if (Properties.ShouldSerialize(writer, PropertyIndex.Color))
        writer.Write("Color", this.m_color);
      if (Properties.ShouldSerialize(writer, PropertyIndex.ColorTransparency))
        writer.Write("ColorTransparency", this.m_transparency);

    }

    [CLSCompliant(false)]
    [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
    [SuppressMessage("Microsoft.Maintainability", "CA1500:VariableNamesShouldNotMatchFieldNames",
      MessageId = "b")]
    protected override void Load(SysaVo.WinForms.Internal.IPersistReader reader)
    
    {
      base.Load(reader);
      bool skipOwnProperties = false;
      if (skipOwnProperties)
        return;
      this.Properties.Load(reader);
      PersistableStyle persistStyle = reader.Style;

      // b is true for a full load, when the reader style lacks the Partial flag; then any own
      // property not read is reset to its default, while a partial load keeps current values.
      bool b = (((int)reader.Style) & ((int)PersistableStyle.Partial)) == 0;

      bool flag = false;
      if (Properties.ShouldSerialize(reader, PropertyIndex.ToolTip))
      {
        string ToolTip = null;
        flag = reader.Read("ToolTip", ref ToolTip);
        if (flag) m_toolTip = Properties.Set(ToolTip,
          PropertyIndex.ToolTip);
      }
      if (b && (!flag))
        ResetToolTip();

      // flag is cleared before each property so a success from the previous read does not suppress
      // this property's reset.
      flag = false;

      if (Properties.ShouldSerialize(reader, PropertyIndex.Color))
      {
        Color Color = default(Color);
        flag = reader.Read("Color", ref Color);
        // Loads straight into the field, bypassing the Color setter, so the loaded transparency is
        // not replaced by this color's alpha and no repaint is triggered.
        if (flag) m_color = Properties.Set(Color,
          PropertyIndex.Color);
      }
      if (b && (!flag))
        ResetColor();

      flag = false;

      if (Properties.ShouldSerialize(reader, PropertyIndex.ColorTransparency))
      {
        byte ColorTransparency = 0;
        flag = reader.Read("ColorTransparency", ref ColorTransparency);
        if (flag) m_transparency = Properties.Set(ColorTransparency,
          PropertyIndex.ColorTransparency);
      }
      if (b && (!flag))
        ResetColorTransparency();

    }

    /// <summary>
    /// ShouldSerializeX and ResetX follow the naming pattern the WinForms designer and property
    /// grid use to decide persistence and to offer Reset for each property.
    /// </summary>
    [Obfuscation(Exclude = true)]
    bool ShouldSerializeToolTip()
    {
      return this.Properties.IsSet(PropertyIndex.ToolTip);
    }

    /// <summary>
    /// Resets the ToolTip to its default value.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetToolTip()
    {
      // Each reset restores the default through the manager and then repaints the gauge.
      m_toolTip = this.Properties.Reset(PropertyIndex.ToolTip, (string)null);
      Repaint();
    }

    [Obfuscation(Exclude = true)]
    bool ShouldSerializeColor()
    {
      return this.Properties.IsSet(PropertyIndex.Color);
    }

    /// <summary>
    /// Resets the Color to its default value.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetColor()
    {
      m_color = this.Properties.Reset(PropertyIndex.Color, Color.Empty);
      Repaint();
    }

    [Obfuscation(Exclude = true)]
    bool ShouldSerializeColorTransparency()
    {
      return this.Properties.IsSet(PropertyIndex.ColorTransparency);
    }

    /// <summary>
    /// Resets the ColorTransparency to its default value.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetColorTransparency()
    {
      m_transparency = this.Properties.Reset(PropertyIndex.ColorTransparency, c_defaultTransparency);
      Repaint();
    }
    #endregion //serialization

  }
}
