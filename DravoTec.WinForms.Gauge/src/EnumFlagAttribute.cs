namespace DravoTec.WinForms.Gauge {
  using System;
  using System.Reflection;

  /// <summary>
  /// Attribute used to identify Flags enumerations.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field | AttributeTargets.Enum)]
  [Obfuscation(Exclude = true)]
  internal class EnumFlagAttribute : Attribute {
    /// <summary>
    /// Marks an enum value as a combination of other values rather than a single one.
    /// </summary>
    private readonly bool m_isCombination;

    /// <summary>
    /// Initializes a new instance of this class.
    /// </summary>
    /// <param name="isCombination"><c>true</c> when the given value is a combination value for other values (the location of the text is such an enum element)
    /// <c>false</c> otherwise (the alignment of the text indicator is such an enum element).</param>
    public EnumFlagAttribute(bool isCombination) {
      m_isCombination = isCombination;
    }

    /// <summary>
    /// Gets a value indicating whether the given value is a combination value for other values (the location of the text is such an enum element)
    /// or not (the alignment of the text indicator is such an enum element).
    /// </summary>
    public bool IsCombination {
      get {
        return m_isCombination;
      }
    }
  }
}
