/*
 * Helpers shared across the gauge library for validation, persistence setup, drawing, file lookup,
 * matrix maths and tooltip text. Most methods are independent static functions. The persistence
 * overloads set the file contents and version on the writer before starting it. GetClosestAngle
 * and TransformRectangle build on Distance. DisplayedToolTip hands its text to MacroProcessor for
 * value substitution.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge.CalculatedValues;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using SysaVo.WinForms.Internal;
using System.IO;
using System.Text;

namespace DravoTec.WinForms.Gauge
{
	internal class GaugeUtils
	{
		/// <summary>
		/// Neutral cultures carry no region-specific number formats, so they are rejected; a null
		/// culture passes.
		/// </summary>
		public static void ValidateInputCulture(System.Globalization.CultureInfo culture)
		{
			if (culture != null && culture.IsNeutralCulture)
				throw new ArgumentException("The culture is neutral. Therefore, it cannot be used in formatting and parsing.");
		}

		public static bool IsNullOrEmpty(string value)
		{
			return value == null || value == string.Empty;
		}

		/// <summary>
		/// Uses the gauge's runtime type name as the persistence signature.
		/// </summary>
		public static void Start(IPersistBase pers, FileFormat format, BaseGauge serializedGauge)
		{
			Start(pers, format, serializedGauge, serializedGauge.GetType().Name);
		}

		internal static void Start(IPersistBase pers, FileFormat format, object serializedObj, string signature)
		{
			// Template formats store only the appearance part of the object; all other formats
			// store the default contents.
			FileContents fileContents = (format == FileFormat.BinaryTemplate) || (format == FileFormat.XmlTemplate)
				? FileContents.Appearance
				: FileContents.Default;
			pers.FileContents = (int) fileContents;
			pers.FileVersion = 8;
			pers.Start(serializedObj, signature);
		}

		public static StyleTargetTypes GetTargetType(Type type)
		{
			if (type == typeof (RadialGauge))
				return StyleTargetTypes.RadialGauge;
			if (type == typeof (HorizontalGauge))
				return StyleTargetTypes.HorizontalGauge;
			if (type == typeof (VerticalGauge))
				return StyleTargetTypes.VerticalGauge;
			if (type == typeof (DigitalPanel))
				return StyleTargetTypes.DigitalPanel;
			throw new ArgumentException("Invalid target.");
		}

		/// <summary>
		/// Draws the "no style" placeholder: a white fill, a red diagonal from the top-left to the
		/// bottom-right corner, and a black border. The graphics state is saved and restored, so
		/// the smoothing change does not leak to later drawing. The existing NakedObjects bit is
		/// kept while high quality is added.
		/// </summary>
		public static void DrawNoneStyle(IGraphicsEx g, RectangleF bounds, float thickness)
		{
			object stateCtx = g.Save();
			g.Smooth = SmoothFlags.HighQuality | (g.Smooth & SmoothFlags.NakedObjects);

			using (Brush brush = new SolidBrush(Color.White))
				g.PaintRectangle(brush, null, bounds.X, bounds.Y, bounds.Width, bounds.Height);
			using (Pen pen = new Pen(Color.Red, thickness))
				g.DrawLine(pen, bounds.X, bounds.Y, bounds.Width + bounds.X, bounds.Height + bounds.Y);
			using (Pen pen = new Pen(Color.Black, thickness))
			{
				pen.LineJoin = LineJoin.Round;
				g.PaintRectangle(null, pen, bounds.X, bounds.Y, bounds.Width, bounds.Height);
			}
			g.Restore(stateCtx);
		}

		/// <summary>
		/// A null calculated value is ignored. The method rejects linking a value to itself as its
		/// own source, and it allows only one target per calculated value.
		/// </summary>
		public static void AttachCalculatedValue(IIndicator targetValue, CalculatedValue calculatedValue)
		{
			if (calculatedValue == null)
				return;

			if (calculatedValue.SourceValue == targetValue)
				throw new ArgumentException("Recursion detected.");
			if (calculatedValue.TargetValue != null)
				throw new ArgumentException("A calculated value cannot have more than one target value.");
			calculatedValue.TargetValue = targetValue;
		}

		/// <summary>
		/// Searches, in order, the folder of the assembly containing ShareUtils, the install bin
		/// folder, the current directory, then the assembly folders. The first folder holding the
		/// file wins, and null means the file was not found. If building the list throws, the
		/// locations added before the failure are still searched.
		/// </summary>
		public static FileInfo FindGaugeRelatedFile(string fileName)
		{
			ArrayList locationsToTest = new ArrayList();
			try
			{
				locationsToTest.Add(new FileInfo(typeof (ShareUtils).Assembly.Location).Directory);
				locationsToTest.Add(new DirectoryInfo(Path.Combine(Singleton<ProductInfo>.Instance.InstallPath, "bin")));
				locationsToTest.Add(new DirectoryInfo(Directory.GetCurrentDirectory()));
				locationsToTest.AddRange(ShareUtils.GetAssemblyFolders());
			}
			catch (Exception)
			{
			}

			FileInfo result = null;
			foreach (DirectoryInfo di in locationsToTest)
			{
				if (di == null)
					continue;
				string styleFullName = Path.Combine(di.FullName, fileName);
				if (File.Exists(styleFullName))
				{
					result = new FileInfo(styleFullName);
					break;
				}
			}
			return result;
		}

		public static string RangeToString(IRange range)
		{
			return string.Format("{0} ({1}, {2})", range.GetType().Name, range.Min, range.Max);
		}

		public static bool AreMatricesEqual(Matrix m1, Matrix m2)
		{
			// Compares element by element with exact float equality and no tolerance.
			for (int i = 0; i < m1.Elements.Length; i++)
			{
				if (m1.Elements[i] != m2.Elements[i])
					return false;
			}
			return true;
		}

		public static bool IsIdentity(Matrix matrix)
		{
			// A new Matrix is already identity; comparing against it tests for identity.
			using (Matrix temp = new Matrix())
			{
				temp.Reset();
				return AreMatricesEqual(matrix, temp);
			}
		}

		public static string OutputMatrix(Matrix matrix)
		{
			StringBuilder builder = new StringBuilder();
				
			// Produces the elements as a comma-separated list, for example "1,0,0,1,0,0" for
			// identity.
			foreach (float element in matrix.Elements)
			{
				float value = element;
				builder.Append(value);
				builder.Append(",");
			}
			// Removes the trailing comma left by the loop.
			builder.Length--;
			return builder.ToString();
		}

		public static FileInfo InitializeLogInfo(string prefix)
		{
			return InitializeLogInfo(prefix, true);
		}

		/// <summary>
		/// Builds "&lt;prefix&gt;.&lt;assembly version&gt;.log" in the Log folder under the install
		/// path, creating the folder if needed. A failed delete is ignored, and any other failure
		/// returns null instead of throwing.
		/// </summary>
		public static FileInfo InitializeLogInfo(string prefix, bool delete)
		{
			try
			{
				string logPath = Path.Combine(Singleton<ProductInfo>.Instance.InstallPath, "Log");
				if (!Directory.Exists(logPath))
					Directory.CreateDirectory(logPath);
				string logPathName = Path.Combine(logPath, prefix + "." + AssemblyInformationProvider.Current.AssemblyVersion + ".log");
				if (delete)
				{
					try
					{
						if (File.Exists(logPathName))
							File.Delete(logPathName);
					}
					catch (Exception)
					{
					}
				}
				return new FileInfo(logPathName);
			}
			catch
			{
			}
			return null;
		}

		public static Type[] GetValidIndicatorTypes(Type scaleType)
		{
			// Radial scales accept needles and markers; every other scale accepts fillers and
			// markers.
			return scaleType == typeof (RadialScale)
				? new Type[] {typeof (Needle), typeof(Marker)}
				: new Type[] {typeof (Filler), typeof (Marker)};
		}

		/// <summary>
		/// Places each angle on a circle of radius 1 and compares straight-line distances to the
		/// reference point. The nearer of angle1 and angle2 is returned, and on a tie angle2 is
		/// returned.
		/// </summary>
		public static float GetClosestAngle(float angle1, float angle2, float angle)
		{
			RadialPoint rp1 = new RadialPoint(1, angle1);
			RadialPoint rp2 = new RadialPoint(1, angle2);
			RadialPoint rp3 = new RadialPoint(1, angle);

			float d1 = Distance(rp1.CartesianCoordinate, rp3.CartesianCoordinate);
			float d2 = Distance(rp2.CartesianCoordinate, rp3.CartesianCoordinate);
			return d1 < d2 ? angle1 : angle2;
		}

		public static float Distance(PointF pt1, PointF pt2)
		{
			return (float) Math.Sqrt((pt1.X - pt2.X)*(pt1.X - pt2.X) + (pt1.Y - pt2.Y)*(pt1.Y - pt2.Y));
		}

		/// <summary>
		/// Swapping into min/max order does not change the result, which equals the plain average
		/// of each coordinate.
		/// </summary>
		public static PointF Middle(PointF pt1, PointF pt2)
		{
			float minX = pt1.X;
			float minY = pt1.Y;
			float maxX = pt2.X;
			float maxY = pt2.Y;
			if (minX > maxX)
				ShareUtils.Swap(ref minX, ref maxX);
			if (minY > maxY)
				ShareUtils.Swap(ref minY, ref maxY);
			return new PointF((maxX - minX)/2 + minX, (maxY - minY)/2 + minY);
		}

		public static Matrix CreateOrthonormalCenteredMatrix(RectangleF target)
		{
			// Uses the shorter side for both axes, so the scale stays equal horizontally and
			// vertically. For example, a 200x100 target gives a size of 100 in both directions.
			float hSize = Math.Min(target.Width, target.Height);
			return CreateCenteredMatrix(target, hSize, hSize);
		}

		public static RectangleF TransformRectangle(Matrix transform, RectangleF rect)
		{
			// Transforms the corner, and also the origin and unit x-vector. The distance between
			// the last two gives the scale with the translation cancelled out. For example,
			// Scale(2,2) maps (0,0) and (1,0) to (0,0) and (2,0), so a 10x5 rectangle becomes
			// 20x10. Only the x-axis scale is measured, and rotation is not reflected in the size.
			PointF[] points = new PointF[]
			{
				new PointF(rect.X, rect.Y), PointF.Empty, new PointF(1, 0)
			};
			transform.TransformPoints(points);

			PointF newPointF = points[0];
			float scale = Distance(points[1], points[2]);
			return new RectangleF(newPointF, new SizeF(rect.Width*scale, rect.Height*scale));
		}

		private static Matrix CreateCenteredMatrix(RectangleF target, float hSize, float vSize)
		{
			// Centres on the target's own size, without its X and Y offset. Y is negated because
			// it starts from ShareUtils.CreateInvertedMatrix. Scaling by half the size maps unit
			// coordinates from -1 to 1 across hSize by vSize.
			PointF middle = new PointF(target.Width/2, target.Height/2);
			Matrix result = ShareUtils.CreateInvertedMatrix();
			result.Translate(middle.X, -middle.Y);
			result.Scale(hSize/2, vSize/2);
			return result;
		}

		public static double GetAngleInRadian(float angleInDegree)
		{
			return angleInDegree*Math.PI/180;
		}

		public static float GetAngleInDegree(double angleInRadian)
		{
			return (float) (angleInRadian*180/Math.PI);
		}

        public static string DisplayedToolTip(DravoTec.WinForms.Gauge.HitDetection.IHitTestTarget target)
        {
            string toolTipString;
            // An assembly-wide setting chooses between the target's ToString and macro expansion
            // of its ToolTip text.
            if (AssemblySettings.Current.UseToStringForToolTip)
            {
                toolTipString = target.ToString();
            }
            else
            {
                MacroProcessor mp = new MacroProcessor(target.ToolTip, target);
                toolTipString = mp.Replace();
            }
            return toolTipString;
        }
	}
}
