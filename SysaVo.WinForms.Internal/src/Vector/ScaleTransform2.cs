/*
 * Scales a matrix by X and Y factors about a pivot that is given as a fraction of the bounds, and
 * can multiply the factors by the bounds size. ParseValue reads the values by name from strings,
 * and SetValue reads them as boxed floats. Apply appends three steps: a translation that moves the
 * pivot to the origin, the scaling, and the translation back.
 */
using System.Drawing.Drawing2D;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
  internal class ScaleTransform2 : Transform, IXamlObject
  {
    private PointF center;
    private float scaleX;
    private float scaleY;
    private bool relative;

    public ScaleTransform2()
    {
      // By default the pivot is the middle of the bounds and both factors are one, so points stay
      // where they are; relative stays false.
      center = new PointF(0.5f, 0.5f);
      scaleX = scaleY = 1f;
    }

    public ScaleTransform2(PointF center, float scaleX, float scaleY, bool relative)
    {
      this.center = center;
      this.scaleX = scaleX;
      this.scaleY = scaleY;
      this.relative = relative;
    }

    public override bool ParseValue(string name, string value)
    {
      switch (name)
      {
        case "CenterX":
          center.X = VectorUtils.ParseFloat(value);
          return true;
        case "CenterY":
          center.Y = VectorUtils.ParseFloat(value);
          return true;
        case "ScaleX":
          scaleX = VectorUtils.ParseFloat(value);
          return true;
        case "ScaleY":
          scaleY = VectorUtils.ParseFloat(value);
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

    public override bool SetValue(string name, object value)
    {
      switch (name)
      {
        case "CenterX":
          // The value must be a boxed float; a boxed value of any other type throws
          // InvalidCastException when it is unboxed.
          center.X = (float)value;
          return true;
        case "CenterY":
          center.Y = (float)value;
          return true;
        case "ScaleX":
          scaleX = (float)value;
          return true;
        case "ScaleY":
          scaleY = (float)value;
          return true;
        default:
          return base.SetValue(name, value);
      }
    }

    bool IXamlObject.SetValue(string name, object value)
    {
      return SetValue(name, value);
    }

    #endregion

    public float ScaleX
    {
      get
      {
        return scaleX;
      }
    }

    public float ScaleY
    {
      get
      {
        return scaleY;
      }
    }

    public override void Apply(Matrix matrix, RectangleF bounds, PointF center)
    {
      // A NaN pivot X skips both translations, so the scaling then happens about the origin.
      bool hasCenter = !float.IsNaN(this.center.X);
      float dx = 0f;
      float dy = 0f;
      if (hasCenter)
      {
        dx = bounds.Left + this.center.X * bounds.Width;
        dy = bounds.Top + this.center.Y * bounds.Height;
        // The center argument moves the pivot further, also as a fraction of the bounds size.
        // Example: bounds at (0, 0) sized 200 by 100, with the pivot at (0.5, 0.5) and the
        // argument at (0.1, 0), give a pivot at (120, 50).
        dx += center.X * bounds.Width;
        dy += center.Y * bounds.Height;
        matrix.Translate(-dx, -dy, MatrixOrder.Append);
      }
      // Relative factors are multiplied by the bounds size, so a scaleX of 0.5 on a box 200 wide
      // scales by 100.
      if (relative)
        matrix.Scale(scaleX * bounds.Width, scaleY * bounds.Height, MatrixOrder.Append);
      else
        matrix.Scale(scaleX, scaleY, MatrixOrder.Append);
      if (hasCenter)
        matrix.Translate(dx, dy, MatrixOrder.Append);
    }

    public override string GetDescription()
    {
      return "Scale " + scaleX.ToString() + "," + scaleY.ToString() + " Center" + center.ToString();
    }
  }
}
