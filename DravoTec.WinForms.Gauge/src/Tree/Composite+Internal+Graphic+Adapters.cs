using System.Drawing;


namespace DravoTec.WinForms.Gauge.Tree {
	/// <summary>
	/// Identifies a leaf adapter for range leaves
	/// </summary>
	internal interface IRangeLeafAdapter {
		/// <summary>
		/// Gets the thickness
		/// </summary>
		float AppliedThickness { get;}

		/// <summary>
		/// Gets the radius
		/// </summary>
		float Radius { get;}

		/// <summary>
		/// Gets the border of the range
		/// </summary>
		BarBorder Border { get;}

		/// <summary>
		/// Determines the color of the range
		/// </summary>
		Color Color { get;}

		/// <summary>
		/// Determines the alternate color of the range
		/// </summary>
		Color AlternateColor { get;}

		/// <summary>
		/// Determines the pattern of the range
		/// </summary>
		System.Drawing.Drawing2D.HatchStyle Pattern { get;}

		/// <summary>
		/// Determines the fill type of the range
		/// </summary>
		StripFillType FillType { get;}

		/// <summary>
		/// Determines the min value of the range
		/// </summary>
		double MinValue { get;}

		/// <summary>
		/// Determines the max value of the range
		/// </summary>
		double MaxValue { get;}

		/// <summary>
		/// Queries whether the full range is used for gradient
		/// </summary>
		bool UseFullRangeForGradient { get;}
	}

	/// <summary>
	/// Identifies a leaf adapter for text leaves
	/// </summary>
	internal interface ITextLeafAdapter {
		/// <summary>
		/// Gets the font color of the text
		/// </summary>
		Color FontColor { get;}

		/// <summary>
		/// Gets the text displayed on the leaves
		/// </summary>
		string DisplayedText { get;}

		/// <summary>
		/// Gets the alignment of the text
		/// </summary>
		StringAlignment Alignment { get;}

		/// <summary>
		/// Gets the line alignment of the text
		/// </summary>
		StringAlignment LineAlignment { get;}

        /// <summary>
        /// Gets the font
        /// </summary>
        GaugeFont Font { get;}

		/// <summary>
		/// Gets the size of the text
		/// </summary>
		SizeF DisplayedTextSize { get;}
	}
}
