using System;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Specifies the return codes for AllowableAngles methods.
	/// </summary>
#if !SILVERLIGHT
	[Serializable]
#endif
	[Flags]
	[System.Reflection.Obfuscation(Feature="renaming")]
	internal enum AllowableAngleResults
	{
		/// <summary>
		/// Represents that the entire Angle Scale is out of the allowable start and sweep angle
		/// </summary>
		StartAndSweepAnglesOutOfRange = 0,
		/// <summary>
		/// Represents that the entire Angle Scale is within the allowable start and sweep angle
		/// </summary>
		StartAndSweepAnglesInRange = (1 | SweepAngleInRangeIfScaleDockAgainstAllowableStartAngle | SweepAngleInRangeIfScaleDockAgainstAllowableEndAngle),
		/// <summary>
		/// Represents that the AngleScale start angle is within the allowable start angle
		/// </summary>
		StartAngleInRange = 1,
		/// <summary>
		/// Angular Scale sweep angle can be displayed in range whether the scale is docked 
		/// against the allowable start angle or against the allowable end angle.
		/// </summary>
		SweepAngleInRange = (SweepAngleInRangeIfScaleDockAgainstAllowableStartAngle | SweepAngleInRangeIfScaleDockAgainstAllowableEndAngle),
		/// <summary>
		/// When the scale will be drawn from allowable start angle, its sweep angle is drawn in range
		/// </summary>
		SweepAngleInRangeIfScaleDockAgainstAllowableStartAngle = 2,
		/// <summary>
		/// When the scale will be drawn to allowable end angle, its sweep angle is drawn in range 
		/// </summary>
		SweepAngleInRangeIfScaleDockAgainstAllowableEndAngle = 4
	}
}
