using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

namespace DravoTec.WinForms.Gauge {
    /// <summary>
    /// Represents a point in Radial coordinate system. This structure is read- write.
    /// </summary>
    public struct RadialPoint {
        #region Constructor
        /// <summary>
        /// Creates new RadialPoint structure.
        /// </summary>
        /// <param name="radius">The length of a radial vector.</param>
        /// <param name="angle">The angular coordinate of a point (in degrees).</param>
        public RadialPoint(float radius, float angle)  {
            // The constructor stores the angle as given. Only the Angle setter applies
            // ShareUtils.ReduceAngle, so a constructed point may hold an angle outside 0 to 360.
            m_angle = angle;
            m_radius = radius;
        }
		#endregion

		#region Properties
        /// <summary>
        /// Gets or sets the angular coordinate. The setter reduces the passed value to a 0 to 360 angular value,
        /// even if it was negative or greater than 360. The value specified in degrees and
        /// always measured clockwise from the zero direction (towards east). In case of elliptic gauge this is
        /// a relative angle.
        /// </summary>
        [NotifyParentProperty(true)]
        public float Angle {
            get {
                return m_angle;
            }
            set  {
                m_angle = ShareUtils.ReduceAngle(value);
            }
        }

        /// <summary>
        /// Gets or sets the radial coordinate of a point. The radius specified in units of the underlying gauge coordinate system.
        /// In case of elliptic gauges this is a relative radius.
        /// </summary>
        [NotifyParentProperty(true)]
        public float Radius {
            get {
                return m_radius;
            }
            set  {
                m_radius = value;
            }
        }
		#endregion

		#region Implementation
		/// <summary>
        /// Gets a string representation of radial coordinate.
        /// </summary>
        /// <returns></returns>
        public override string ToString() {
            return string.Format("Radius: {0} - Angle: {1}", this.Radius, this.Angle);
        }

        /// <summary>
        /// Tests two Radial coordinate structures for equality.
        /// </summary>
        /// <param name="lhs"></param>
        /// <param name="rhs"></param>
        /// <returns></returns>
        public static bool operator  == (RadialPoint lhs, RadialPoint rhs) {
            // Exact float comparison. Angles that differ only by a full turn compare unequal
            // unless both went through the setter.
            return lhs.Angle == rhs.Angle && lhs.Radius == rhs.Radius;
        }

        /// <summary>
        /// Tests two Radial coordinate structures for inequality.
        /// </summary>
        /// <param name="lhs"></param>
        /// <param name="rhs"></param>
        /// <returns></returns>
        public static bool operator  != (RadialPoint lhs, RadialPoint rhs) {
            return !(lhs == rhs);
        }
        /// <summary>
        /// Tests obj for equality with this structure.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals(object obj)  {
            if (!(obj is RadialPoint))
                return false;
            return this == (RadialPoint)obj;
        }
        /// <summary>
        /// Returns a hash code combined from this structure's properties. Doesn't guarantee unique values.
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode() {
            // The casts truncate, so angle 45.7 with radius 12.3 gives 45012. Radii of 1000 or
            // more overlap the angle part, which is allowed for a hash.
            return (int) m_angle * 1000 + (int) m_radius;
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets a structure representing a point with zero radial and zero angular coordinate.
        /// </summary>
        public static RadialPoint Empty = new RadialPoint(0, 0);

        /// <summary>
        /// Gets the cartesian coordinates of a radial point (in the units of underlying coordinate system).
        /// </summary>
        public PointF CartesianCoordinate {
            get {
                // Rotates (Radius, 0) by Angle degrees. With the y axis pointing down, a positive
                // angle turns clockwise: radius 10 at angle 90 gives about (0, 10).
                PointF[] cartesianPt = new PointF[1] { new PointF(Radius, 0) };
                Matrix m = new Matrix();
                m.Reset();
                m.Rotate(Angle);                
                m.TransformPoints(cartesianPt);
                // A new Matrix is created on every get, so it is disposed here to release its GDI+
                // handle.
                m.Dispose();
                return cartesianPt[0];
            }
        }
        #endregion

		#region State
		private float m_angle;
        private float m_radius;
		#endregion
	}
}
