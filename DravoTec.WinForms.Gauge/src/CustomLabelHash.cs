namespace DravoTec.WinForms.Gauge {
  using System.Collections;
  using System.ComponentModel;
  using System.Globalization;
  using System.Reflection;
  using System.Text.RegularExpressions;
  using System;
  using System.Text;
  using DravoTec.WinForms.Gauge.Designer;
  using SysaVo.WinForms.Internal;

  /// <summary>
  /// Represents a hash-like (key-value) collection of custom labels.
  /// The key is of type <see cref="double"/>, and the value of type <see cref="string"/>.
  /// </summary>
  [TypeConverter(typeof(CustomLabelHashTypeConverter))]
  public class CustomLabelHash : IPersistable, IEnumerable, IPropertyManagerContainer {

    /// <summary>
    /// Keys are doubles, so lookups need the exact same double value; for example, 0.1+0.2 is not
    /// the key 0.3.
    /// </summary>
    private readonly Hashtable m_hash;
    private readonly Scale m_parentScale;
    private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(PropertyNames, new int[0]);

    internal CustomLabelHash(Scale scale) {
      m_parentScale = scale;
      m_hash = new Hashtable();
    }

    /// <include file='Doc.xml' path='Gauge_API_Doc/Other_Functions/GetEnumerator/*'/>
    public IEnumerator GetEnumerator() {
      // Enumerates keys only, in hashtable order and not in sorted order.
      return m_hash.Keys.GetEnumerator();
    }

    private void InvalidateGauge() {
      m_parentScale.InvalidateGauge();
    }

    private void Repaint() {
      InvalidateGauge();
    }

    /// <summary>
    /// Gets the number of the elements in the current collection.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public Int32 Count {
      get { return m_hash.Count; }
    }

    /// <summary>
    /// Clears all custom labels from the hash.
    /// </summary>
    public void Clear() { m_hash.Clear();  InvalidateGauge(); }

    /// <include file='Doc.xml' path='Gauge_API_Doc/CustomLabelHash_Properties/TheI/*'/>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [NotifyParentProperty(true)]
    public String this[double key] {
      get {
        return m_hash[key] as string;
      }
      // Assigning null removes the key, so a stored value is never null. The gauge is invalidated
      // even when nothing changed, and the labels count as set, so they are saved.
      set {
        if (value == null) {
          m_hash.Remove(key);
        } else {
          m_hash[key] = value;
        }
        Properties.Set(PropertyIndex.SerializedValuePrivate);
        InvalidateGauge();
      }
    }

    #region Support Methods

    #region General

    /// <summary>
    /// A new ascending array is built on each access, and it fixes the order of SerializedValue.
    /// </summary>
    internal double[] SortedKeys {
      get {
        ArrayList array = new ArrayList();
        foreach (DictionaryEntry pair in m_hash) {
          array.Add((double)pair.Key);
        }
        array.Sort();

        return (double[])array.ToArray(typeof(double));
      }
    }

    #endregion

    #endregion

    #region Serialization support

    #region SerializedValue

    private string SerializedValuePrivate {
      get {
        return SerializedValue;
      }
      set {
        // Properties.Set returns the value that is then applied through SerializedValue, which
        // replaces all labels.
        this.SerializedValue = Properties.Set(value, PropertyIndex.SerializedValuePrivate);
      }
    }

    /// <summary>
    /// Gets or sets the value of the hash in serialized format.
    /// 
    /// This property can be used to set the hash in one step, instead of individually filling it with tuples key-value
    /// <br/><B>Warning:</B> This property is provided for Visual Studio to serialize this hash and should not be used in any other way.
    /// </summary>
    [NotifyParentProperty(true)]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [HiddenAPI]
    public string SerializedValue {
      // Produces key='k', value='v' pairs joined by ", ", with null when empty. A value containing
      // a quote cannot be parsed back by the setter's pattern.
      get {
        StringBuilder sb = new StringBuilder();
        double[] keys = SortedKeys;

        foreach (double key in keys) {
          string value = this[key];
          if (value != null) {
            // Keys are formatted and later parsed with the invariant culture, so text saved under
            // one culture parses under another.
            sb.AppendFormat(CultureInfo.InvariantCulture, "key='{0}', value='{1}'", key, value);
            sb.Append(", ");
          }
        }

        if (keys.Length > 0) {
          // Removes the separator after the final pair.
          sb.Length = sb.Length - ", ".Length;
        }

        if (sb.ToString().Trim() == string.Empty) {
          return null;
        }
        return sb.ToString();
      }
      set {
        // Clears first, so a format error leaves the hash empty rather than holding its old
        // labels.
        Clear();
        if (value!=null && value.Trim() != string.Empty) {
          string stringValue = value.Trim();

          // Text between matches is ignored, so only a string with no match at all is rejected.
          Regex regex = new Regex(@"\s*key\s*=\s*'([^']*)'\s*,\s*value\s*=\s*'([^']*)'\s*", RegexOptions.Singleline | RegexOptions.IgnoreCase);
          MatchCollection matchCollection = regex.Matches(stringValue);
          if (matchCollection.Count == 0) {
             ThrowInvalidFormatException(value, null);
          }
          foreach (Match match in matchCollection) {
            double key = 0;
            try {
              key = double.Parse(match.Groups[1].Value, CultureInfo.InvariantCulture);
            } catch (Exception exception) {
              ThrowInvalidFormatException(value, exception);
            }

            string curValue = match.Groups[2].Value;

            // A duplicate key keeps the value that appears last.
            this[key] = curValue;
          }

        }
      }
    }

    /// <summary>
    /// Gets a value indicating whether this property is in a nondefault state and should be persisted.
    /// 
    /// This method is required only by the Visual Studio Designer, which uses
    /// the return value to determine whether or not to persist the value of this property.    
    /// </summary>
    /// <returns>True in case this property should be persisted</returns>
    [EditorBrowsable(EditorBrowsableState.Never)]
    [HiddenAPI]
    public bool ShouldSerializeSerializedValue() {
      return !(Count == 0);
    }

    private static void ThrowInvalidFormatException(string value, Exception innerException) {
      string message = string.Format("Error when converting \"{0}\" to {1}", value, typeof(CustomLabelHash));
      if (innerException == null) {
        throw new FormatException(message);
      }
      throw new FormatException(message, innerException);
    }



    #endregion

    #endregion

    #region IPropertyManagerContainer Members

    private PropertyManager.ContainerCollection GetPropertyManagerContainers() {
      return null;
    }

    [CLSCompliant(false)]
    protected virtual void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty) {
      // Property Managers handled in the current object
      Properties.SaveState(savedPropertyManagers, level, index);
      isAnyPropertySet = Properties.IsAnySet;
      isAnyPropertyDirty = Properties.IsAnyDirty;
    }

    void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty) {
      ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
    }

    [CLSCompliant(false)]
    protected virtual void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations) {
      // Property Managers handled in the current object
      Properties.RestoreFromState(savedPropertyManagers, level, index);
    }

    void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations) {
      RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
    }

    protected virtual void ResetDirty() {
      Properties.ResetDirty();
    }

    void IPropertyManagerContainer.ResetDirty() {
      ResetDirty();
    }

    protected virtual void MakeSetDirty() {
      Properties.MakeSetDirty();
    }

    void IPropertyManagerContainer.MakeSetDirty() {
      MakeSetDirty();
    }

    #endregion

    #region IPersistable Members

    void IPersistable.Save(IPersistWriter writer) {
      Save(writer);
    }

    [CLSCompliant(false)]
    protected virtual void Save(IPersistWriter writer) {
      Properties.Save(writer);
      PersistableStyle style = writer.Style;
      if (Properties.ShouldSerialize(writer, PropertyIndex.SerializedValuePrivate)) {
        writer.Write("SerializedValuePrivate", this.SerializedValue);
      }
    }

    void IPersistable.Load(IPersistReader reader) {
      Load(reader);
    }

    [CLSCompliant(false)]
    protected virtual void Load(IPersistReader reader) {
      Properties.Load(reader);
      PersistableStyle style = reader.Style;
      // The flag is true when the ProjectForCurrentVersion bit is absent. In that case a missing
      // value resets the labels.
      bool isProjectForCurrentVersion = (style &PersistableStyle.ProjectForCurrentVersion) == 0;
      bool isAnyValueRead = false;
      if (Properties.ShouldSerialize(reader, PropertyIndex.SerializedValuePrivate)) {
        string requestedSerializedValuePrivateValue = null;
        isAnyValueRead = reader.Read("SerializedValuePrivate", ref requestedSerializedValuePrivateValue);
        if (isAnyValueRead) {
          this.SerializedValue = this.Properties.Set(requestedSerializedValuePrivateValue, PropertyIndex.SerializedValuePrivate); 
        }
      }
      if (isProjectForCurrentVersion && !isAnyValueRead) {
        ResetSerializedValuePrivate();
      }
    }

    [Obfuscation(Exclude = true)]
    private bool ShouldSerializeSerializedValuePrivate() {
      return Properties.IsSet(PropertyIndex.SerializedValuePrivate);
    }

    /// <include file='Doc.xml' path='Gauge_API_Doc/Other_Functions/ResetSerializedValuePrivate/*'/>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetSerializedValuePrivate() {
      // Resetting to null clears every label through the SerializedValue setter.
      this.SerializedValue = this.Properties.Reset(PropertyIndex.SerializedValuePrivate, (System.String)null); 
      Repaint();
    }

    #endregion

    private static readonly string[] PropertyNames = new string[] { "SerializedValuePrivate" };

    private static class PropertyIndex {
      public const int SerializedValuePrivate = 0;
    }
  }
}
