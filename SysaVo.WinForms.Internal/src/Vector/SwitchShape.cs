/*
 * Draws only those children of a container whose assigned value matches the selected property
 * value. A child with no value is drawn only while no child has been drawn yet.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace SysaVo.WinForms.Internal.Vector
{
  internal class SwitchShape : ContainerShape
  {
    private int m_Property;

    public SwitchShape()
    {
      // Until P or Property is set, -1 is selected, so only children tagged -1 or children with no
      // tag can match.
      m_Property = -1;
    }

    public override void PaintChildren(IGraphicsEx gfx, RectangleF bounds, float density, bool activeState, ShapePaintInfo paintInfo)
    {
      bool noneDrawn = true;
      foreach (Shape shape in shapes)
      {
        int s;
        if (shape.m_parentData == null)
        {
          // A child with no tag counts as a match only while no earlier child was drawn; once a
          // child is drawn, untagged children are skipped.
          if (!noneDrawn)
            continue;
          s = m_Property;
        }
        else
          s = (int)shape.m_parentData;
        if (s == m_Property)
        {
          RectangleF r = shape.Bounds(ref bounds);
          shape.Draw(gfx, ref r, ref r, density, paintInfo);
          noneDrawn = false;
        }
      }
    }

    public override bool SetValue(string tag, object value)
    {
      if (tag == "P" || tag == "Property")
      {
        m_Property = Convert.ToInt32(value);
        return true;
      }
      else
        return base.SetValue(tag, value);
    }

    public override bool HandleChildValue(object child, string tag, object value)
    {
      // A child value may carry the prefix S. or Switch., which is removed before the tag is
      // matched, so S.V and Switch.Value both set the child's value.
      if (tag.StartsWith("S."))
        tag = tag.Substring(2);
      else if (tag.StartsWith("Switch."))
        tag = tag.Substring(7);
      switch (tag)
      {
        case "V":
        case "Value":
          ((Shape)child).m_parentData = Convert.ToInt32(value);
          return true;
        default:
          return base.HandleChildValue(child, tag, value);
      }
    }
  }
}
