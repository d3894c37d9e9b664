/*
 * Base of the vector transforms: GetMatrix builds a new identity matrix and lets the transform add
 * its steps to it, or returns null when no transform is given.
 */
using System.Drawing.Drawing2D;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
  public abstract class Transform : XamlObject
  {
    public static Matrix GetMatrix(Transform matrixOperations, RectangleF bounds, PointF center)
    {
      Matrix matrix;
      if (matrixOperations == null)
        matrix = null;
      else
      {
        matrix = new Matrix();
        matrixOperations.Apply(matrix, bounds, center);
      }
      return matrix;
    }

    public abstract void Apply(Matrix matrix, RectangleF bounds, PointF center);
  }
}
