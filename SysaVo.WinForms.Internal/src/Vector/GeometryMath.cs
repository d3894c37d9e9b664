/*
 * Angle and ellipse math. It converts between degrees and radians, wraps angles into [0, 360),
 * finds points on an ellipse from a parametric angle and measures how far a point lies inside an
 * ellipse's boundary. TryOffsetRectangleOutside builds on DistanceToEllipseBoundary.
 * ComputeRoundedOffsetPoint and AdjustAngleTowardTarget build on ComputeOffsetPoint.
 */
using System;
using System.Drawing;
namespace SysaVo.WinForms.Internal.Vector
{
	internal static class GeometryMath
	{
		public const double Epsilon = 1e-13;

		/// <summary>
		/// Adding 1e-13 before flooring lets a value a rounding error below an integer count as
		/// that integer, so 0.99999999999999 floors to 1, not 0.
		/// </summary>
		public static double FloorWithTolerance(double value)
		{
			return Math.Floor(value + 0.0000000000001);
		}

		/// <summary>
		/// Brings the angle into [0, 360) by whole turns: -30 becomes 330 and 720 becomes 0.
		/// </summary>
		public static void NormalizeAngle(ref double angle)
		{
			while (angle >= 360.0)
			{
				angle -= 360.0;
			}
			while (angle < 0.0)
			{
				angle += 360.0;
			}
		}

		public static double DegreesToRadians(double degrees)
		{
			return degrees * Math.PI / 180.0;
		}

		public static double RadiansToDegrees(double radians)
		{
			return radians * 180.0 / Math.PI;
		}

		/// <summary>
		/// Returns the ellipse radius along the line from the center through the point, minus the
		/// point's distance from the center, so the result is positive inside and negative outside.
		/// Example: radii 4 and 2 with the point offset (2, 2) give a boundary of sqrt(64/10) ≈
		/// 2.53 and a distance ≈ 2.83, so the result is ≈ -0.30.
		/// </summary>
		public static double DistanceToEllipseBoundary(int x, int y, int centerX, int centerY, int radiusX, int radiusY)
		{
			x -= centerX;
			y -= centerY;
			// A point on either axis returns the larger radius without subtracting its distance;
			// the x check also keeps the slope below from dividing by zero.
			if (x == 0)
			{
				return Math.Max(radiusX, radiusY);
			}
			if (y == 0)
			{
				return Math.Max(radiusX, radiusY);
			}
			double slope = (double)y / x;
			// Atan only yields -90..90 degrees, but the formula uses squared sine and cosine, so
			// the quadrant does not matter.
			double angle = Math.Atan(slope);
			double sin = Math.Sin(angle);
			double cos = Math.Cos(angle);
			double radiusXSquared = (double)radiusX * radiusX;
			double radiusYSquared = (double)radiusY * radiusY;
			double boundary = Math.Sqrt(radiusXSquared * radiusYSquared / (radiusXSquared * sin * sin + radiusYSquared * cos * cos));
			double distance = Math.Sqrt((double)x * x + (double)y * y);
			return boundary - distance;
		}

		/// <summary>
		/// Returns false and leaves rect untouched if any corner lies outside the ellipse.
		/// Otherwise it moves rect by half of the smallest corner margin in the direction of angle,
		/// which is in radians here; the int casts truncate toward zero.
		/// </summary>
		public static bool TryOffsetRectangleOutside(ref Rectangle rect, ref Rectangle ellipseBounds, double angle)
		{
			int halfWidth = ellipseBounds.Width / 2;
			int halfHeight = ellipseBounds.Height / 2;
			int centerX = (ellipseBounds.X + ellipseBounds.Right) / 2;
			int centerY = (ellipseBounds.Y + ellipseBounds.Bottom) / 2;
			double distance = DistanceToEllipseBoundary(rect.Right, rect.Y, centerX, centerY, halfWidth, halfHeight);
			if (distance < 0.0)
			{
				return false;
			}
			double minDistance = distance;
			distance = DistanceToEllipseBoundary(rect.Right, rect.Bottom, centerX, centerY, halfWidth, halfHeight);
			if (distance < 0.0)
			{
				return false;
			}
			if (distance < minDistance)
			{
				minDistance = distance;
			}
			distance = DistanceToEllipseBoundary(rect.X, rect.Bottom, centerX, centerY, halfWidth, halfHeight);
			if (distance < 0.0)
			{
				return false;
			}
			if (distance < minDistance)
			{
				minDistance = distance;
			}
			distance = DistanceToEllipseBoundary(rect.X, rect.Y, centerX, centerY, halfWidth, halfHeight);
			if (distance < 0.0)
			{
				return false;
			}
			if (distance < minDistance)
			{
				minDistance = distance;
			}
			rect.X += (int)(minDistance * Math.Cos(angle) / 2.0);
			rect.Y += (int)(minDistance * Math.Sin(angle) / 2.0);
			return true;
		}

		/// <summary>
		/// angle is in degrees and the result is the parametric ellipse point, so for unequal radii
		/// its direction from the center differs from angle.
		/// </summary>
		public static void ComputeOffsetPoint(double angle, int radiusX, int radiusY, int centerX, int centerY, out double x, out double y)
		{
			double radians = DegreesToRadians(angle);
			double sin = Math.Sin(radians);
			double cos = Math.Cos(radians);
			if (sin == 0.0 && cos == 0.0)
			{
				sin = 0.0;
				cos = 1.0;
			}
			y = centerY + radiusY * sin;
			x = centerX + radiusX * cos;
		}

		public static void ComputeRoundedOffsetPoint(double angle, int radiusX, int radiusY, int centerX, int centerY, out int x, out int y)
		{
			double pointX;
			double pointY;
			ComputeOffsetPoint(angle, radiusX, radiusY, centerX, centerY, out pointX, out pointY);
			// Taking the floor of the value plus 0.5 rounds halves upward: 2.5 gives 3 and -2.5
			// gives -2.
			y = (int)Math.Floor(pointY + 0.5);
			x = (int)Math.Floor(pointX + 0.5);
		}

		/// <summary>
		/// The result is in degrees, from -180 to 180, following Atan2.
		/// </summary>
		public static double GetAngleDegrees(double x, double y)
		{
			double radians = Math.Atan2(y, x);
			return RadiansToDegrees(radians);
		}

		/// <summary>
		/// Converts a parametric angle into the actual direction of the resulting ellipse point.
		/// Radii within 2 of each other count as a circle, and the angle is returned unchanged.
		/// Example with radii 10 and 5: an angle of 45 gives point (7.07, 3.54), about 26.57. An
		/// angle of 300 gives (5, -4.33), about -40.9, which is wrapped to 319.1 because the input
		/// was positive.
		/// </summary>
		public static double AdjustAngleTowardTarget(double angle, int radiusX, int radiusY)
		{
			if (Math.Abs(radiusX - radiusY) <= 2)
			{
				return angle;
			}
			double x;
			double y;
			ComputeOffsetPoint(angle, radiusX, radiusY, 0, 0, out x, out y);
			double result = GetAngleDegrees(x, y);
			if (result < 0.0 && angle > 0.0)
			{
				result += 360.0;
			}
			return result;
		}
	}
}
