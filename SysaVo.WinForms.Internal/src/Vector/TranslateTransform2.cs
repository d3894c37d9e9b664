/*
 * Appends a translation to a matrix, either by fixed amounts or, when relative, by fractions of
 * the bounds size; its values are read from markup by name.
 */
using System;
using System.Drawing.Drawing2D;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
  internal class TranslateTransform2 : Transform, IXamlObject
  {
    private float tx;
    private float ty;
    private bool relative;

    public TranslateTransform2()
    {
      // When the transform is built from markup, its offsets are fractions of the bounds unless
      // RelativeScale is set to false; both offsets default to zero.
      this.relative = true;
    }

    public TranslateTransform2(float tx, float ty, bool relative)
    {
      this.tx = tx;
      this.ty = ty;
      this.relative = relative;
    }

    public override bool ParseValue(string name, string value)
    {
      switch (name)
      {
        case "X":
          tx = VectorUtils.ParseFloat(value);
          return true;
        case "Y":
          this.ty = VectorUtils.ParseFloat(value);
          return true;
        case "RelativeScale":
          // Boolean.Parse accepts only true or false, in any case and with surrounding white space
          // ignored; any other text throws FormatException.
          this.relative = Boolean.Parse(value);
          return true;
        default:
          return false;
      }
    }

    #region IXamlObject Members

    bool IXamlObject.ParseValue(string name, string value)
    {
      return ParseValue(name, value);
    }

    #endregion

    public override void Apply(Matrix matrix, RectangleF bounds, PointF center)
    {
      // Example: a tx of 0.25 on bounds 200 wide moves by 50. The center argument is not read.
      if (relative)
        matrix.Translate(tx * bounds.Width, ty * bounds.Height, MatrixOrder.Append);
      else
        matrix.Translate(tx, ty, MatrixOrder.Append);
    }

    public override string GetDescription()
    {
      return "Translate " + tx.ToString() + "," + ty.ToString();
    }
  }
}
