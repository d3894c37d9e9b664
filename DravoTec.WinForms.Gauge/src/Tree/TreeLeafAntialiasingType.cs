using System;

namespace DravoTec.WinForms.Gauge.Tree
{
  #region TreeLeafAntialiasingType Enum

  /// <summary>
  /// Represents the antialiasingtype available for a leaf within the tree.
  /// </summary>
  internal enum TreeLeafAntialiasingType
  {
    /// <summary>
    /// Use the current antialiasing option.
    /// </summary>
    UseCurrentAntialiasingOption,

    /// <summary>
    /// Antialiasing.
    /// </summary>
    Antialiasing,

    /// <summary>
    /// No antialiasing.
    /// </summary>
    NoAntialiasing
  } // Enum TreeLeafAntialiasingType

  #endregion
} // Namespace DravoTec.WinForms.Gauge.Tree
