/*
 * Shared helpers for the vector engine: parsers that read numbers, points and matrix strings from
 * path and transform text, a reader for name:value pairs in a style string, color conversion, XML
 * save and load, plane geometry, and cross drawing used by the trace writers. The parsers share a
 * position index passed by ref, so successive calls consume the text left to right, and every
 * parsed number is rounded to two decimals.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml.Serialization;
using DravoTec.WinForms.Gauge.VectorialEngine.Readers;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.VectorialEngine.Diagnostics;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	static class EngineUtils
	{
		/// <summary>
		/// Decimal places kept by RoundNumber; for example 1.236 becomes 1.24.
		/// </summary>
		const int c_decimalRound = 2;

		public static float RoundNumber(float f)
		{
			return (float)System.Math.Round(f, c_decimalRound);
		}

		public static PointF RoundPoint(PointF pt)
		{
			return new PointF(RoundNumber(pt.X), RoundNumber(pt.Y));
		}

		/// <summary>
		/// Only text beginning with "matrix(" is parsed; index 7 is just past that prefix, and six
		/// numbers are read in order as the matrix elements. Example: "matrix(1 0 0 1 5 10)" gives
		/// a translation by (5,10). Any other text yields the identity matrix.
		/// </summary>
		public static Matrix ReadMatrix(string matrixString)
		{
			Matrix result;
			if (matrixString.StartsWith("matrix("))
			{
				int i = 7;
				float a = ReadNumber(matrixString, ref i);
				float b = ReadNumber(matrixString, ref i);
				float c = ReadNumber(matrixString, ref i);
				float d = ReadNumber(matrixString, ref i);
				float e = ReadNumber(matrixString, ref i);
				float f = ReadNumber(matrixString, ref i);
				result = new Matrix(a, b, c, d, e, f);
			}
			else
			{
				result = new Matrix();
				result.Reset();
			}

			return result;
		}

		/// <summary>
		/// Scans from i over digits, '.', 'e', and '-' only as the first character or right after
		/// 'e', then parses the token with the invariant culture. Example: "12.5e-1,3" at i=0 reads
		/// "12.5e-1" = 1.25 and leaves i at 8, just past the comma. An empty token, for example at
		/// a letter or '+', makes float.Parse throw.
		/// </summary>
		public static float ReadNumber(string path, ref int i)
		{
			int j;
			for (j = i; j < path.Length; j++)
			{
				char c = path[j];
				if (!((c >= '0' && c <= '9') || c == '.' || c == 'e' || (c == '-' && (j == i || path[j - 1] == 'e'))))
					break;
			}
			string s = path.Substring(i, j - i);
			float result = float.Parse(s, System.Globalization.CultureInfo.InvariantCulture);
			i = j;
			if (i < path.Length)
			{
				if (path[i] == ',' || path[i] == ' ')
					i++;		// Strip just one comma or space - doesn't work if space and comma in a row!
			}
			return RoundNumber(result);
		}

		public static PointF ReadPoint(string path, ref int i, char cMarker, PointF ptCurr)
		{
			float x = ReadNumber(path, ref i);

			// Skip
			// Moves past any separators until a digit, '.' or leading '-' is found. This stops on
			// the first character that could start the y value.
			for (; i < path.Length; i++)
			{
				char c = path[i];
				if ((c >= '0' && c <= '9') || c == '.' || c == '-')
					break;
			}

			float y = ReadNumber(path, ref i);

			// Uppercase markers use absolute coordinates
			if (cMarker >= 'A' && cMarker <= 'Z')
				return new PointF(x, y);

			// Any marker that is not an uppercase letter is relative: for 'l' with ptCurr (10,10),
			// the values 5 and -2 give (15,8).
			return new PointF(x + ptCurr.X, y + ptCurr.Y);
		}

		public static float Distance(PointF pt1, PointF pt2)
		{
			return (float)Math.Sqrt((pt1.X - pt2.X) * (pt1.X - pt2.X) + 
				(pt1.Y - pt2.Y) * (pt1.Y - pt2.Y));
		}

		/// <summary>
		/// Draws a vertical and a horizontal line through center, each 2 * crossSize long.
		/// </summary>
		public static void DrawCross(IGraphicsEx g, PointF center, float crossSize, Color color, float thickness)
		{
			Pen p = new Pen(color, thickness);
			g.DrawLine(p, center.X, center.Y - crossSize, center.X, center.Y + crossSize);
			p.Dispose();

			p = new Pen(color, thickness);
			g.DrawLine(p, center.X - crossSize, center.Y, center.X + crossSize, center.Y);
			p.Dispose();
		}

		public static void DrawCross(IGraphicsEx g, PointF center, float crossSize, Color color)
		{
			// Default thickness for crosses; the graphics transform in effect scales it.
			DrawCross(g, center, crossSize, color, 0.01f);
		}

		public static void DrawCoordinateSystem(IGraphicsEx g, PointF center, float ratio)
		{
			DrawCoordinateSystem(g, center, ratio, Color.Black);
		}

		/// <summary>
		/// A cross in the main color, plus a red cross a tenth its size at the same center.
		/// </summary>
		public static void DrawCoordinateSystem(IGraphicsEx g, PointF center, float ratio, Color mainColor)
		{
			DrawCross(g, center, ratio, mainColor);
			DrawCross(g, center, ratio * 0.1f, Color.Red);
		}

		public static void DrawCoordinateSystem(IGraphicsEx g, PointF center)
		{
			DrawCoordinateSystem(g, center, 1.0f);
		}

		public static AdobeBlendingMode BlendingModeFromStyle(string style)
		{
			string val = GetStyleValue(style, "adobe-blending-mode:");
			if (val != null)
			{
				System.ComponentModel.TypeConverter tc = System.ComponentModel.TypeDescriptor.GetConverter(typeof(AdobeBlendingMode));
				// The value is converted with the enum's type converter; a value that is not a
				// member name makes the converter throw. Without the key the mode is Normal.
				return (AdobeBlendingMode)tc.ConvertFromInvariantString(val);
			}
			return AdobeBlendingMode.Normal;
		}

		/// <summary>
		/// "#" strings go through the HTML parser, "none" in any letter case gives Color.Empty, and
		/// anything else, such as a color name, goes to ColorConverter.
		/// </summary>
		public static Color ColorFromString(string colorString)
		{
			if (colorString.StartsWith("#"))
				return ColorTranslator.FromHtml(colorString);
	
			if (colorString.ToLower() == "none")
				return Color.Empty;

			ColorConverter converter = new ColorConverter();
			return (Color)converter.ConvertFrom(colorString);
		}

		[System.Diagnostics.Conditional("DEBUG")]
		public static void AssertAreEqual(float value1, float value2, float range) 
		{
		}

		public static Color ColorFromString(string colorString, byte alpha)
		{
			return Color.FromArgb(alpha, ColorFromString(colorString));
		}

		/// <summary>
		/// The group's opacity supplies the alpha applied to the parsed color.
		/// </summary>
		public static Color ColorFromString(string colorString, GroupInfo groupInfo)
		{
			return ColorFromString(colorString, groupInfo.Opacity.AlphaTransparency);
		}

		public static void Swap(ref PointF p1, ref PointF p2)
		{
			PointF temp = p1;
			p1 = p2;
			p2 = temp;
		}

		public static void Swap(ref Color clr1, ref Color clr2)
		{
			Color temp = clr1;
			clr1 = clr2;
			clr2 = temp;
		}

		public static void Swap(ref float v1, ref float v2)
		{
			float temp = v1;
			v1 = v2;
			v2 = temp;
		}

		/// <summary>
		/// Finds the first occurrence of name anywhere in style; the value runs to the next ';' or
		/// the end and is trimmed. Example: "fill:red; stroke:blue" with "stroke:" gives "blue". A
		/// missing name or an empty value returns null.
		/// </summary>
		public static string GetStyleValue(string style, string name)
		{
			int startIndex = style.IndexOf(name);
			if (startIndex == -1)
				return null;

			startIndex = startIndex + name.Length;
			int endIndex = style.IndexOf(';', startIndex);
			if (endIndex == -1)
				endIndex = style.Length;

			string result = style.Substring(startIndex, endIndex - startIndex).Trim();
			return (result != string.Empty) ? result : null;
		}

		public static void SaveToXml(string path, object obj, string elementName)
		{
			System.IO.FileStream stream = null;
			XmlSerializer serializer;
			// Without an element name the serializer uses the type's default root; otherwise it
			// overrides the root element name.
			if (elementName == null)
				serializer = new XmlSerializer(obj.GetType());
			else 
			{
				XmlRootAttribute root = new XmlRootAttribute();
				root.ElementName = elementName;
				serializer = new XmlSerializer(obj.GetType(), root);
			}
			
			try
			{
				// FileMode.Create replaces an existing file; the finally block closes the stream
				// even when serialization throws.
				stream = new System.IO.FileStream(path, System.IO.FileMode.Create);
				serializer.Serialize(stream, obj);
			}
			finally
			{
				if (stream != null)
					stream.Close();
			}
		}

		public static object LoadFromXml(string path, XmlSerializer xmlSerializer)
		{
			object obj = null;
			// A missing file returns null without an error, so callers must check for null before
			// casting.
			if (System.IO.File.Exists(path))
			{
				System.IO.FileStream stream = null;
				try
				{
					stream = new System.IO.FileStream(path, System.IO.FileMode.Open);
					obj = xmlSerializer.Deserialize(stream);
				}
				finally
				{
					if (stream != null)
						stream.Close();
				}
			}

			return obj;
		}

		public static object LoadFromXml(string path, Type type)
		{
			return LoadFromXml(path, new XmlSerializer(type));
		}
		
		public static object LoadFromXml(string path, Type type, string elementName)
		{
			XmlRootAttribute root = new XmlRootAttribute(elementName);
			XmlSerializer xmlSerializer = new XmlSerializer(type, root);
			return LoadFromXml(path, xmlSerializer);
		}

		/// <summary>
		/// Largest distance from center to any of the four corners; center (0,0) and a 3-by-4
		/// rectangle at the origin give 5.
		/// </summary>
		public static float FindFarCorner(PointF center, RectangleF rect)
		{
			float maxRadius = 0;
			maxRadius = Math.Max(maxRadius, Distance(center, new PointF(rect.Left, rect.Top)));
			maxRadius = Math.Max(maxRadius, Distance(center, new PointF(rect.Left, rect.Bottom)));
			maxRadius = Math.Max(maxRadius, Distance(center, new PointF(rect.Right, rect.Top)));
			maxRadius = Math.Max(maxRadius, Distance(center, new PointF(rect.Right, rect.Bottom)));

			return maxRadius;
		}

		public static double AngleInRadian(PointF center, PointF p)
		{
			// Axis-aligned cases are answered directly: a point straight left gives -PI, where
			// Atan2 would give +PI, and identical points throw ArgumentException.
			if (p.Y == center.Y)
			{
				if (p.X < center.X)
					return -Math.PI;
				else if (p.X > center.X)
					return 0.0;
				else
					throw new ArgumentException();
			}
			if (p.X == center.X)
			{
				if (p.Y < center.Y)
					return -Math.PI / 2.0;
				else
					return Math.PI / 2.0;
			}
			return Math.Atan2(p.Y - center.Y , p.X - center.X);
		}

		/// <summary>
		/// When the farthest corner lies beyond radius, the result moves by the overshoot opposite
		/// to angle; otherwise it stays (0,0). Example: angle 0, farthest corner 15, radius 10
		/// gives (-5,0).
		/// </summary>
		public static PointF FitRectangleInCircle(RectangleF rect, PointF center, float radius, double angle)
		{
			float cornerMaxRadius = FindFarCorner(center, rect);

			PointF result = new PointF();
			if (cornerMaxRadius > radius)
			{
				result.X = (float)(-(Math.Cos(angle) * (cornerMaxRadius - radius)));
				result.Y = (float)(-(Math.Sin(angle) * (cornerMaxRadius - radius)));
			}
			return result;
		}
	}
}
