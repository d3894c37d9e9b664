using System;

namespace SysaVo.WinForms.Internal.Vector
{
	/// <summary>
	/// How a Unit value is read: Pixel as it stands, Percentage of the available size, Star as a
	/// share of the space left in a grid, Auto as the measured size of the content.
	/// </summary>
	public enum UnitType
	{
		Pixel,
		Percentage,
		Star,
		Auto
	}

	/// <summary>
	/// Line end shapes as named in markup. The values equal System.Drawing.Drawing2D.LineCap's.
	/// </summary>
	public enum PenLineCap
	{
		Flat = 0,
		Square = 1,
		Round = 2,
		Triangle = 3
	}

	/// <summary>
	/// Line join shapes as named in markup. The values equal System.Drawing.Drawing2D.LineJoin's.
	/// </summary>
	public enum PenLineJoin
	{
		Miter = 0,
		Bevel = 1,
		Round = 2
	}

	public enum HorizontalAlignment
	{
		Left,
		Center,
		Right,
		Stretch
	}

	public enum VerticalAlignment
	{
		Top,
		Center,
		Bottom,
		Stretch
	}

	/// <summary>
	/// Options passed from DataTemplate.Paint to every shape through ShapePaintInfo.
	/// </summary>
	[Flags]
	public enum DataTemplatePaintFlags
	{
		None = 0
	}
}
