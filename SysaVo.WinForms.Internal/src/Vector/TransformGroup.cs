/*
 * Combines transforms into one. Each child added from markup joins a list, and Apply runs the list
 * in the order it was added, on the same matrix with the same bounds and center.
 */
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
  internal class TransformGroup : Transform, IXamlObject
  {
    private List<Transform> m_matrixOps;

    public TransformGroup()
    {
      m_matrixOps = new List<Transform>();
    }

    public override void Apply(Matrix matrix, RectangleF bounds, PointF center)
    {
      foreach (Transform op in m_matrixOps)
        op.Apply(matrix, bounds, center);
    }

    public void AddTransform(Transform matrixOps)
    {
      this.m_matrixOps.Add(matrixOps);
    }

    #region IXamlObject Members

    public override bool AddChild(object child)
    {
      // A child that is not a Transform throws InvalidCastException.
      AddTransform((Transform)child);
      return true;
    }

    bool IXamlObject.AddChild(object child)
    {
      return AddChild(child);
    }

    #endregion
  }
}
