/*
 * Rotates a matrix by an angle in degrees about a pivot that is given as a fraction of the bounds,
 * with its values read by name from markup strings.
 */
using System.Drawing.Drawing2D;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
  internal class RotateTransform : Transform, IXamlObject
  {
    private PointF center;
    private float angle;

    public RotateTransform()
    {
      // The default pivot is the middle of the bounds, and the angle stays zero until it is set.
      center = new PointF(0.5f, 0.5f);
    }

    public RotateTransform(PointF center, float angle)
    {
      this.center = center;
      this.angle = angle;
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
        case "Angle":
          angle = VectorUtils.ParseFloat(value);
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

    public override void Apply(Matrix matrix, RectangleF bounds, PointF unused)
    {
      // Example: a center of (0.5, 0.5) with bounds at (10, 20) sized 100 by 40 turns about (60,
      // 40). RotateAt with no order argument prepends, while the other transforms here append. The
      // third argument is not read.
      matrix.RotateAt(angle, new PointF(bounds.Left + center.X * bounds.Width, bounds.Top + center.Y * bounds.Height));
    }

    public override string GetDescription()
    {
      return "Rotate " + this.angle.ToString() + " Center" + center.ToString();
    }
  }
}
