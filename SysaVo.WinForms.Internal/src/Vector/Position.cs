/*
 * Converts a pair of units into a point: percentage coordinates are scaled by the given area's
 * width or height, and any other unit type is taken as its raw value.
 */
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
	internal struct Position
	{
		public Unit x;
		public Unit y;

		/// <summary>
		/// The result is offset by the rectangle's origin: with dims at (10,20) sized 200x100,
		/// x=50% and y=5 give (110,25).
		/// </summary>
		public PointF Locate(RectangleF dims)
		{
			float  resultX=this.x.Value;

			if(this.x.UnitType==UnitType.Percentage)
			{
				resultX=resultX*dims.Width/100f;
			}

			resultX+=dims.X;
			float  resultY=this.y.Value;

			if(this.y.UnitType==UnitType.Percentage)
			{
				resultY=resultY*dims.Height/100f;
			}

			resultY+=dims.Y;

			return(new PointF(resultX,resultY));
		}

		/// <summary>
		/// Same scaling as the rectangle overload but without an origin offset, so the point is
		/// relative to the size.
		/// </summary>
		public PointF Locate(SizeF size)
		{
			float  resultX=this.x.Value;

			if(this.x.UnitType==UnitType.Percentage)
			{
				resultX=resultX*size.Width/100f;
			}

			float  resultY=this.y.Value;

			if(this.y.UnitType==UnitType.Percentage)
			{
				resultY=resultY*size.Height/100f;
			}

			return(new PointF(resultX,resultY));
		}
	}
}
