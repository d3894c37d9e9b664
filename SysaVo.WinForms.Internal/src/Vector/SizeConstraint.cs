/*
 * Resolves a width and height constraint against an available area. Percentage units are scaled by
 * the area and capped by a nonzero maximum, while other unit types pass through as their raw
 * values.
 */
using System;
using System.Drawing;

namespace SysaVo.WinForms.Internal.Vector
{
	internal struct SizeConstraint
	{
		public Unit width;
		public Unit height;
		public float minWidth;
		public float maxWidth;
		public float minHeight;
		public float maxHeight;

		public SizeF ResolveSize(RectangleF dims)
		{
			float  resultWidth=this.width.Value;
			if(this.width.UnitType==UnitType.Percentage)
			{
				resultWidth=resultWidth*dims.Width/100f;

				// A maximum of 0 means no cap: 50% of 300 with maxWidth 120 gives 120.
				if(this.maxWidth!=0f)
				{
					resultWidth=Math.Min(resultWidth,this.maxWidth);
				}
			}

			float  resultHeight=this.height.Value;
			if(this.height.UnitType==UnitType.Percentage)
			{
				resultHeight=resultHeight*dims.Height/100f;

				if(this.maxHeight!=0f)
				{
					resultHeight=Math.Min(resultHeight,this.maxHeight);
				}
			}

			return(new SizeF(resultWidth,resultHeight));
		}

		/// <summary>
		/// Only the numeric values are checked, so a zero of any unit type counts.
		/// </summary>
		public bool IsZero()
		{
			if(this.width.Value==0f)
			{
				return(this.height.Value==0f);
			}
			return(false);
		}
	}
}
