/*
 * Holds a click value and two integers, location and detected, exposed as properties, with value
 * equality over all three fields.
 */
using System;

namespace DravoTec.WinForms.CategBar.Internal
{
	[System.Runtime.InteropServices.ComVisible(false)]
	public struct DetectInfo
	{
		internal CategoryItem.Click click;
		internal int location;
		internal int detected;

		public CategoryItem.Click Click
		{
			get	{	return this.click;	}
			set	{	this.click = value;	}
		}

		public int ItemLocation
		{
			get	{	return this.location;	}
			set	{	this.location = value;	}
		}

		public int ItemDetected
		{
			get	{	return this.detected;	}
			set	{	this.detected = value;	}
		}

		#region  Comparison methods

		public override bool Equals(object obj)
		{
			// Compares the boxed struct field by field, so all three
			// fields must match.
			if (!(obj is DetectInfo))
			{
				return false;
			}
			DetectInfo other = (DetectInfo)obj;
			return (this.location == other.location && this.detected == other.detected && object.Equals(this.click, other.click));
		}

		public override int GetHashCode()
		{
			// Hashing on location alone still agrees with Equals, since equal values share the
			// same location.
			return this.location;
		}

		public static bool operator == (DetectInfo det1, DetectInfo det2)
		{
			// Boxes both values and compares them through Equals.
			return (det1.Equals(det2));
		}

		public static bool operator != (DetectInfo det1, DetectInfo det2)
		{
			return !(det1.Equals(det2));
		}

		public int Compare(DetectInfo det2)
		{
			// Only tells equal (0) from not equal (1); it gives no ordering.
			if (this.Equals(det2))
			{
				return 0;
			}
			return 1;
		}

		#endregion

	}
}
