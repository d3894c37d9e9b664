/*
 * Base for SVG shape readers. A subclass parses its own geometry attributes and hands the rest to
 * ProcessSvgAttribute, which fills the shape state that the subclass exposes through State. The
 * style attribute is split into opacity, fill, stroke, stroke width and blending mode, and values
 * missing from the style are taken from the enclosing group. An id may carry a mask list after a
 * mask: marker, and the mask types are stored on the same state with a Mask flag.
 */
using System;
using System.Diagnostics;
using System.Xml.Serialization;
using System.Drawing;
using System.Xml;
using System.Drawing.Drawing2D;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.VectorialEngine.Serialization;

#pragma warning disable 1591
namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
	abstract class VectorialShapeReader
	{
		public abstract void ProcessSvg(XmlReader xmlReader, GroupInfo groupInfo);

		protected abstract VectorialShapeState State
		{
			get;
		}

		/// <summary>
		/// Gives callers the filled state through its interface once ProcessSvg has run.
		/// </summary>
		public IVectorialShapeState Factory
		{
			get
			{
				return State;
			}
		}
	
		private void ExtractMaskType(string value)
		{
			// Masks are cleared first, so a later mask list replaces an earlier one rather than
			// adding to it.
			State.ResetMasks();
			TypeConverter tc = TypeDescriptor.GetConverter(typeof(MaskTypes));
			foreach (string maskTypeName in value.Split('|'))
			{
				MaskTypes maskType;
				try
				{
					maskType = (MaskTypes) tc.ConvertFromInvariantString(maskTypeName.Trim());
				}
				catch
				{
					// A name the converter rejects is recorded as Color and traced, so one bad
					// entry does not stop the others; "Color|xyz" yields Color twice.
					maskType = MaskTypes.Color;
					Trace.WriteLine(string.Format("Convertion Error: {0}", maskTypeName));
				}
				State.AddMasks(maskType);
			}
			State.AddFlags(VectorialShapeFlags.Mask);
		}


		protected void ProcessSvgAttribute(string name, string value, GroupInfo groupInfo)
		{
			BooleanConverter boolConverter = new BooleanConverter();
			switch(name)
			{
				case "style":
					ProcessStyle(value, groupInfo);
					State.AddFlags(VectorialShapeFlags.HasStyle);
					break;
				case "id":
					// For an id such as "dial1mask:Color", the part before the last marker,
					// "dial1", becomes the id and "Color" is read as the mask list.
					int sepIndex = value.LastIndexOf("mask:");
					if (sepIndex >= 0)
					{
						State.SetId(value.Substring(0, sepIndex));
						ExtractMaskType(value.Substring(sepIndex + "mask:".Length));
					}
					else
					{
						State.SetId(value);
					}
					break;

                case "eldevex:render":
					State.Visible = (bool)boolConverter.ConvertFromString(value);
					break;
				
				case "eldevex:exclude":
					State.Exclude = (bool)boolConverter.ConvertFromString(value);
					break;

				case "eldevex:mask":
					ExtractMaskType(value);
					break;
			}

			// This check runs after every attribute. Until a style attribute has been seen, the
			// shape gets its own black brush with the group's opacity, and a later style sets the
			// color and opacity again.
			if ((State.Flags & VectorialShapeFlags.HasStyle) == 0)
			{
				State.AddFlags(VectorialShapeFlags.OwnBrush);
				State.SetColor(Color.Black);
        State.SetOpacity(groupInfo.Opacity);
			}
		}

		void ProcessStyle(string style, GroupInfo groupInfo)
		{
			string opacity = EngineUtils.GetStyleValue(style, "opacity:");
			string fill = EngineUtils.GetStyleValue(style, "fill:");
			string stroke = EngineUtils.GetStyleValue(style, "stroke:");
			if (opacity != null)
			{
				float transparency = System.Single.Parse(opacity, System.Globalization.CultureInfo.InvariantCulture);
				State.SetOpacity(new VectorialOpacity(transparency));
			}
            else
            {
                State.SetOpacity(groupInfo.Opacity);
            }

			if (fill != null && fill.StartsWith("url(#"))
			{
				// Strips the url(# prefix and the closing parenthesis: "url(#grad1)" has length
				// 11, so Substring(5, 5) gives "grad1", the name of a gradient brush.
				State.SetBrushName(fill.Substring(5, fill.Length - 6));
				State.AddFlags(VectorialShapeFlags.GradientBrush);
			}
			else if (fill != null && fill == "none")
			{
				// fill:none leaves the color empty and adds no OwnBrush flag.
				State.SetColor(Color.Empty);
			}
			else
			{
				if (fill == null)
					State.SetColor(Color.Black);
				else
					State.SetColor(EngineUtils.ColorFromString(fill));
				State.AddFlags(VectorialShapeFlags.OwnBrush);
				// The fill color takes its alpha from the opacity set above, which comes from the
				// style or from the group.
				State.SetColor(Color.FromArgb(State.Opacity.AlphaTransparency, State.Color));
			}

			// A missing stroke takes the group's stroke color, while stroke:none leaves the color
			// empty, so no pen is set.
			Color penColor = Color.Empty;
			if (stroke != null && stroke != "none")
				penColor = EngineUtils.ColorFromString(stroke);
			else if (stroke == null)
				penColor = groupInfo.StrokeColor;
			// The stroke width is 1 unless the style gives one.
			float strokeWidth = 1f;
			string sw = EngineUtils.GetStyleValue(style, "stroke-width:");
			if (sw != null)
				strokeWidth = System.Single.Parse(sw, System.Globalization.CultureInfo.InvariantCulture);
			if (penColor != Color.Empty)
			{
				State.SetPen(new PenState(Color.FromArgb(State.Opacity.AlphaTransparency, penColor), strokeWidth));
				State.AddFlags(VectorialShapeFlags.OwnPen);
			}

			State.SetBlendingMode(EngineUtils.BlendingModeFromStyle(style));
			// Normal is treated as unset, so the group's blending mode applies instead.
			if (State.BlendingMode == AdobeBlendingMode.Normal)
				State.SetBlendingMode(groupInfo.BlendingMode);
		}
	}
}
