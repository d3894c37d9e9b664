using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;

namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// Parsing of markup attribute text into drawing values, and small geometry helpers shared by
	/// the shapes and brushes. Numbers are read with the invariant culture, so the decimal
	/// separator is always a point.
	/// </summary>
	internal static class VectorUtils
	{
		private static readonly char[] listSeparators = new char[] { ',', ' ', '\t', '\r', '\n' };

		public static float ParseFloat(string value)
		{
			return float.Parse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture);
		}

		public static double ParseDouble(string value)
		{
			return double.Parse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// Reads a list of numbers separated by commas and/or white space, e.g. "0,0 10, 20".
		/// </summary>
		private static float[] ParseFloatList(string value)
		{
			string[] parts = value.Split(listSeparators, StringSplitOptions.RemoveEmptyEntries);
			float[] result = new float[parts.Length];
			for (int i = 0; i < parts.Length; i++)
				result[i] = ParseFloat(parts[i]);
			return result;
		}

		/// <summary>
		/// "#RGB", "#ARGB", "#RRGGBB" (opaque) and "#AARRGGBB" hex forms, or a known color name
		/// such as "Red" or "Transparent". Anything else throws FormatException.
		/// </summary>
		public static Color ParseColor(string value)
		{
			string text = value.Trim();
			if (text.StartsWith("#"))
			{
				string hex = text.Substring(1);
				uint v = uint.Parse(hex, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture);
				switch (hex.Length)
				{
					case 3:
						return Color.FromArgb(255, (int) ((v >> 8) & 0xF) * 17, (int) ((v >> 4) & 0xF) * 17, (int) (v & 0xF) * 17);
					case 4:
						return Color.FromArgb((int) ((v >> 12) & 0xF) * 17, (int) ((v >> 8) & 0xF) * 17, (int) ((v >> 4) & 0xF) * 17, (int) (v & 0xF) * 17);
					case 6:
						return Color.FromArgb(unchecked((int) (0xFF000000 | v)));
					case 8:
						return Color.FromArgb(unchecked((int) v));
				}
				throw new FormatException("Unsupported color " + value);
			}
			Color color = Color.FromName(text);
			if (!color.IsKnownColor)
				throw new FormatException("Unsupported color " + value);
			return color;
		}

		/// <summary>
		/// "x,y" or "x y".
		/// </summary>
		public static PointF ParsePointF(string value)
		{
			float[] numbers = ParseFloatList(value);
			if (numbers.Length != 2)
				throw new FormatException("Invalid point " + value);
			return new PointF(numbers[0], numbers[1]);
		}

		/// <summary>
		/// A list of x,y pairs, e.g. "0,0 50,100 100,0".
		/// </summary>
		public static PointF[] ParsePointsF(string value)
		{
			float[] numbers = ParseFloatList(value);
			if ((numbers.Length & 1) != 0)
				throw new FormatException("Invalid point list " + value);
			PointF[] points = new PointF[numbers.Length / 2];
			for (int i = 0; i < points.Length; i++)
				points[i] = new PointF(numbers[2 * i], numbers[2 * i + 1]);
			return points;
		}

		/// <summary>
		/// Four numbers in the order written: x, y, width, height for a rectangle, or left, top,
		/// right, bottom for margins and corner radii. One number stands for all four, and two
		/// give the horizontal and vertical values ("5,10" is 5,10,5,10).
		/// </summary>
		public static RectangleF ParseRectangleF(string value)
		{
			float[] numbers = ParseFloatList(value);
			switch (numbers.Length)
			{
				case 1:
					return new RectangleF(numbers[0], numbers[0], numbers[0], numbers[0]);
				case 2:
					return new RectangleF(numbers[0], numbers[1], numbers[0], numbers[1]);
				case 4:
					return new RectangleF(numbers[0], numbers[1], numbers[2], numbers[3]);
			}
			throw new FormatException("Invalid rectangle " + value);
		}

		/// <summary>
		/// Shrinks rect by a margin kept as left, top, right, bottom in X, Y, Width, Height. With
		/// margin 5,5,10,10 a rectangle 0,0,100,50 becomes 5,5,85,35.
		/// </summary>
		public static RectangleF ApplyMargin(RectangleF rect, RectangleF margin)
		{
			rect.X += margin.X;
			rect.Y += margin.Y;
			rect.Width -= margin.X + margin.Width;
			rect.Height -= margin.Y + margin.Height;
			return rect;
		}

		/// <summary>
		/// Copies the caps and the join to the pen, and the miter limit when it is set (not
		/// negative).
		/// </summary>
		public static void ApplyStrokeAttributes(Pen pen, StrokeAttributes strokeAttr)
		{
			pen.StartCap = (LineCap) strokeAttr.StartLineCap;
			pen.EndCap = (LineCap) strokeAttr.EndLineCap;
			pen.LineJoin = (LineJoin) strokeAttr.LineJoin;
			if (strokeAttr.MiterLimit >= 0f)
				pen.MiterLimit = strokeAttr.MiterLimit;
		}

		/// <summary>
		/// True when there is a pen and it does not yet carry the attributes, so it has to be
		/// rebuilt with them.
		/// </summary>
		public static bool ShouldApplyStrokeAttributes(StrokeAttributes strokeAttr, Pen pen)
		{
			if (pen == null)
				return false;
			if (pen.StartCap != (LineCap) strokeAttr.StartLineCap || pen.EndCap != (LineCap) strokeAttr.EndLineCap)
				return true;
			if (pen.LineJoin != (LineJoin) strokeAttr.LineJoin)
				return true;
			return strokeAttr.MiterLimit >= 0f && pen.MiterLimit != strokeAttr.MiterLimit;
		}

		/// <summary>
		/// The box around the points, widened by half the stroke on every side; empty with no
		/// points.
		/// </summary>
		public static RectangleF Bounds(PointF[] points, float thickness)
		{
			if (points == null || points.Length == 0)
				return RectangleF.Empty;
			float left = points[0].X, right = points[0].X, top = points[0].Y, bottom = points[0].Y;
			foreach (PointF point in points)
			{
				left = Math.Min(left, point.X);
				right = Math.Max(right, point.X);
				top = Math.Min(top, point.Y);
				bottom = Math.Max(bottom, point.Y);
			}
			RectangleF bounds = RectangleF.FromLTRB(left, top, right, bottom);
			bounds.Inflate(thickness / 2f, thickness / 2f);
			return bounds;
		}

		public static RectangleF Bounds(Point[] points, float thickness)
		{
			if (points == null || points.Length == 0)
				return RectangleF.Empty;
			PointF[] pointsF = new PointF[points.Length];
			for (int i = 0; i < points.Length; i++)
				pointsF[i] = points[i];
			return Bounds(pointsF, thickness);
		}

		public static void Swap(ref PointF a, ref PointF b)
		{
			PointF t = a;
			a = b;
			b = t;
		}

		/// <summary>
		/// Reads one value of a markup extension such as "{Binding Path=Width, Converter={StaticResource k},
		/// ConverterParameter=2}": the text after the first '=' at or after start, up to the next
		/// comma or closing brace. A value that is itself in braces is returned whole, braces
		/// included.
		/// </summary>
		public static string GetMarkupValue(string text, int start)
		{
			int equals = text.IndexOf('=', start);
			if (equals == -1)
				throw new FormatException("Invalid markup " + text);
			int begin = equals + 1;
			int depth = 0;
			int i = begin;
			for (; i < text.Length; i++)
			{
				char c = text[i];
				if (c == '{')
					depth++;
				else if (c == '}')
				{
					if (depth == 0)
						break;
					depth--;
					if (depth == 0)
					{
						i++;
						break;
					}
				}
				else if (c == ',' && depth == 0)
					break;
			}
			return text.Substring(begin, i - begin).Trim();
		}

		#region Path data

		/// <summary>
		/// Builds a path from path markup: an optional fill rule "F0" (even-odd, the default) or
		/// "F1" (non-zero), then the commands M, L, H, V, C, S, Q, T, A and Z, upper case for
		/// absolute and lower case for relative coordinates. A command letter may be left out
		/// when it repeats; numbers after a move are lines.
		/// </summary>
		public static GraphicsPath ParsePath(string data)
		{
			PathScanner scanner = new PathScanner(data);
			GraphicsPath path = new GraphicsPath(FillMode.Alternate);
			PointF current = PointF.Empty;
			PointF figureStart = PointF.Empty;
			// The last control point, for the smooth curve commands S and T.
			PointF lastControl = PointF.Empty;
			char lastCommand = ' ';
			char command = ' ';

			scanner.SkipSeparators();
			if (scanner.Peek() == 'F')
			{
				scanner.ReadCommand();
				scanner.SkipSeparators();
				char rule = scanner.ReadCommand();
				if (rule == '1')
					path.FillMode = FillMode.Winding;
				else if (rule != '0')
					throw new FormatException("Invalid fill rule in path " + data);
			}

			while (true)
			{
				scanner.SkipSeparators();
				if (scanner.AtEnd)
					break;
				if (char.IsLetter(scanner.Peek()))
					command = scanner.ReadCommand();
				else if (command == ' ' || command == 'Z' || command == 'z')
					throw new FormatException("Invalid path data " + data);

				bool relative = char.IsLower(command);
				PointF origin = relative ? current : PointF.Empty;
				switch (char.ToUpperInvariant(command))
				{
					case 'M':
					{
						PointF point = Offset(scanner.ReadPoint(), origin);
						path.StartFigure();
						current = figureStart = point;
						// Further pairs after a move are lines of the same kind.
						command = relative ? 'l' : 'L';
						break;
					}
					case 'L':
					{
						PointF point = Offset(scanner.ReadPoint(), origin);
						path.AddLine(current, point);
						current = point;
						break;
					}
					case 'H':
					{
						float x = scanner.ReadNumber() + origin.X;
						PointF point = new PointF(x, current.Y);
						path.AddLine(current, point);
						current = point;
						break;
					}
					case 'V':
					{
						float y = scanner.ReadNumber() + origin.Y;
						PointF point = new PointF(current.X, y);
						path.AddLine(current, point);
						current = point;
						break;
					}
					case 'C':
					{
						PointF c1 = Offset(scanner.ReadPoint(), origin);
						PointF c2 = Offset(scanner.ReadPoint(), origin);
						PointF point = Offset(scanner.ReadPoint(), origin);
						path.AddBezier(current, c1, c2, point);
						lastControl = c2;
						current = point;
						break;
					}
					case 'S':
					{
						// The first control point mirrors the previous curve's second one.
						PointF c1 = IsOneOf(lastCommand, "CcSs") ? Reflect(lastControl, current) : current;
						PointF c2 = Offset(scanner.ReadPoint(), origin);
						PointF point = Offset(scanner.ReadPoint(), origin);
						path.AddBezier(current, c1, c2, point);
						lastControl = c2;
						current = point;
						break;
					}
					case 'Q':
					{
						PointF control = Offset(scanner.ReadPoint(), origin);
						PointF point = Offset(scanner.ReadPoint(), origin);
						AddQuadratic(path, current, control, point);
						lastControl = control;
						current = point;
						break;
					}
					case 'T':
					{
						PointF control = IsOneOf(lastCommand, "QqTt") ? Reflect(lastControl, current) : current;
						PointF point = Offset(scanner.ReadPoint(), origin);
						AddQuadratic(path, current, control, point);
						lastControl = control;
						current = point;
						break;
					}
					case 'A':
					{
						float rx = scanner.ReadNumber();
						float ry = scanner.ReadNumber();
						float rotation = scanner.ReadNumber();
						bool largeArc = scanner.ReadFlag();
						bool sweep = scanner.ReadFlag();
						PointF point = Offset(scanner.ReadPoint(), origin);
						AddArc(path, current, rx, ry, rotation, largeArc, sweep, point);
						current = point;
						break;
					}
					case 'Z':
						path.CloseFigure();
						current = figureStart;
						break;
					default:
						throw new FormatException("Unsupported path command " + command);
				}
				lastCommand = command;
			}
			return path;
		}

		private static PointF Offset(PointF point, PointF origin)
		{
			return new PointF(point.X + origin.X, point.Y + origin.Y);
		}

		private static PointF Reflect(PointF point, PointF center)
		{
			return new PointF(2f * center.X - point.X, 2f * center.Y - point.Y);
		}

		private static bool IsOneOf(char c, string set)
		{
			return set.IndexOf(c) != -1;
		}

		/// <summary>
		/// A quadratic curve is the cubic whose control points lie two thirds of the way from each
		/// end to the quadratic control point.
		/// </summary>
		private static void AddQuadratic(GraphicsPath path, PointF start, PointF control, PointF end)
		{
			PointF c1 = new PointF(start.X + 2f / 3f * (control.X - start.X), start.Y + 2f / 3f * (control.Y - start.Y));
			PointF c2 = new PointF(end.X + 2f / 3f * (control.X - end.X), end.Y + 2f / 3f * (control.Y - end.Y));
			path.AddBezier(start, c1, c2, end);
		}

		/// <summary>
		/// An elliptical arc from start to end given by its radii, the rotation of the x axis in
		/// degrees and the two flags; it is added as cubic curves of at most a quarter turn each.
		/// Radii too small to reach the end point are scaled up, and a zero radius gives a line.
		/// </summary>
		private static void AddArc(GraphicsPath path, PointF start, float radiusX, float radiusY, float rotation, bool largeArc, bool sweep, PointF end)
		{
			if (start == end)
				return;
			double rx = Math.Abs(radiusX);
			double ry = Math.Abs(radiusY);
			if (rx == 0 || ry == 0)
			{
				path.AddLine(start, end);
				return;
			}
			double phi = rotation * Math.PI / 180.0;
			double cosPhi = Math.Cos(phi);
			double sinPhi = Math.Sin(phi);
			// The start point in the ellipse's own axes, relative to the chord's midpoint.
			double dx = (start.X - end.X) / 2.0;
			double dy = (start.Y - end.Y) / 2.0;
			double x1 = cosPhi * dx + sinPhi * dy;
			double y1 = -sinPhi * dx + cosPhi * dy;
			double lambda = (x1 * x1) / (rx * rx) + (y1 * y1) / (ry * ry);
			if (lambda > 1)
			{
				double scale = Math.Sqrt(lambda);
				rx *= scale;
				ry *= scale;
			}
			double numerator = rx * rx * ry * ry - rx * rx * y1 * y1 - ry * ry * x1 * x1;
			double denominator = rx * rx * y1 * y1 + ry * ry * x1 * x1;
			double factor = Math.Sqrt(Math.Max(0, numerator / denominator));
			if (largeArc == sweep)
				factor = -factor;
			double cx1 = factor * rx * y1 / ry;
			double cy1 = -factor * ry * x1 / rx;
			double cx = cosPhi * cx1 - sinPhi * cy1 + (start.X + end.X) / 2.0;
			double cy = sinPhi * cx1 + cosPhi * cy1 + (start.Y + end.Y) / 2.0;

			double theta1 = Math.Atan2((y1 - cy1) / ry, (x1 - cx1) / rx);
			double theta2 = Math.Atan2((-y1 - cy1) / ry, (-x1 - cx1) / rx);
			double delta = theta2 - theta1;
			if (sweep && delta < 0)
				delta += 2 * Math.PI;
			else if (!sweep && delta > 0)
				delta -= 2 * Math.PI;

			int segments = Math.Max(1, (int) Math.Ceiling(Math.Abs(delta) / (Math.PI / 2) - 1e-7));
			double step = delta / segments;
			double k = 4.0 / 3.0 * Math.Tan(step / 4);
			PointF from = start;
			double angle = theta1;
			for (int i = 0; i < segments; i++)
			{
				double next = angle + step;
				double cos1 = Math.Cos(angle), sin1 = Math.Sin(angle);
				double cos2 = Math.Cos(next), sin2 = Math.Sin(next);
				PointF c1 = MapArcPoint(cos1 - k * sin1, sin1 + k * cos1, rx, ry, cosPhi, sinPhi, cx, cy);
				PointF c2 = MapArcPoint(cos2 + k * sin2, sin2 - k * cos2, rx, ry, cosPhi, sinPhi, cx, cy);
				PointF to = i == segments - 1 ? end : MapArcPoint(cos2, sin2, rx, ry, cosPhi, sinPhi, cx, cy);
				path.AddBezier(from, c1, c2, to);
				from = to;
				angle = next;
			}
		}

		private static PointF MapArcPoint(double ux, double uy, double rx, double ry, double cosPhi, double sinPhi, double cx, double cy)
		{
			return new PointF((float) (cx + rx * cosPhi * ux - ry * sinPhi * uy), (float) (cy + rx * sinPhi * ux + ry * cosPhi * uy));
		}

		/// <summary>
		/// Reads path markup: command letters, numbers (which may follow each other without a
		/// separator, as in "1-2" or "0.5.5") and single-digit arc flags.
		/// </summary>
		private sealed class PathScanner
		{
			private readonly string text;
			private int position;

			public PathScanner(string text)
			{
				this.text = text;
			}

			public bool AtEnd
			{
				get { return position >= text.Length; }
			}

			public char Peek()
			{
				return AtEnd ? '\0' : text[position];
			}

			public void SkipSeparators()
			{
				while (!AtEnd && (char.IsWhiteSpace(text[position]) || text[position] == ','))
					position++;
			}

			public char ReadCommand()
			{
				if (AtEnd)
					throw new FormatException("Unexpected end of path data " + text);
				return text[position++];
			}

			public float ReadNumber()
			{
				SkipSeparators();
				int start = position;
				if (!AtEnd && (text[position] == '+' || text[position] == '-'))
					position++;
				bool dot = false;
				while (!AtEnd && (char.IsDigit(text[position]) || (text[position] == '.' && !dot)))
				{
					if (text[position] == '.')
						dot = true;
					position++;
				}
				if (!AtEnd && (text[position] == 'e' || text[position] == 'E'))
				{
					position++;
					if (!AtEnd && (text[position] == '+' || text[position] == '-'))
						position++;
					while (!AtEnd && char.IsDigit(text[position]))
						position++;
				}
				if (position == start)
					throw new FormatException("Number expected in path data " + text);
				return ParseFloat(text.Substring(start, position - start));
			}

			public PointF ReadPoint()
			{
				float x = ReadNumber();
				float y = ReadNumber();
				return new PointF(x, y);
			}

			public bool ReadFlag()
			{
				SkipSeparators();
				char c = ReadCommand();
				if (c != '0' && c != '1')
					throw new FormatException("Arc flag expected in path data " + text);
				return c == '1';
			}
		}

		#endregion
	}
}
