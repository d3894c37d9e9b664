/*
 * Represents an immutable 2D vector with double components, built either from two components or as
 * the difference between two PointF points. Operators give addition, scaling by a float from
 * either side, and the dot product, which Norm and the parallel and perpendicular tests build on.
 * Equality compares both components exactly.
 */
using System;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
    internal struct Vector
    {
        private double m_a1;
        private double m_a2;
        /// <summary>
        /// Components are end minus start, so going from (1,2) to (4,6) gives A1 = 3 and A2 = 4.
        /// </summary>
        public Vector(PointF a1, PointF a2) :
            this((double)(a2.X - a1.X), (double)(a2.Y - a1.Y))
        { }

        public Vector(double a1, double a2)
        {
            m_a1 = a1;
            m_a2 = a2;
        }

        #region properties
        public double A1
        {
            get { return m_a1; }
        }

        public double A2
        {
            get { return m_a2; }
        }
        #endregion

        #region methods
        // somma due vettori
        public static Vector operator +(Vector lhs, Vector rhs)
        {
            return new Vector(lhs.A1 + rhs.A1, lhs.A2 + rhs.A2);
        }

        // scalare per vettore
        public static Vector operator *(float lhs, Vector rhs)
        {
            return new Vector(lhs * rhs.A1, lhs * rhs.A2);
        }

        // prodotto scalare di due vettori
        public static double operator *(Vector lhs, Vector rhs)
        {
            return lhs.A1 * rhs.A1 + lhs.A2 * rhs.A2;
        }

        /// <summary>
        /// Returns true only when the dot product exactly equals the product of the norms and is
        /// positive; for (1,0) and (2,0) the dot product is 2 and the norms give 1 × 2 = 2, so the
        /// result is true.
        /// </summary>
        public static bool IsParallelAndHasSameOrientation(Vector v1, Vector v2)
        {
            double prodotto = v1 * v2;

            return prodotto == Norm(v1) * Norm(v2) && prodotto > 0;
        }

        public static bool IsPerpendiular(Vector v1, Vector v2)
        {
            // A zero vector gives a zero dot product, so it counts as perpendicular to every
            // vector.
            return v1 * v2 == 0;
        }

        // vettore per scalare
        public static Vector operator *(Vector lhs, float rhs)
        {
            // Delegates to the scalar-first operator, so both orders give the same result.
            return rhs * lhs;
        }

        // norma di un vettore
        public static double Norm(Vector v)
        {
            // Euclidean length, so (3,4) gives 5.
            return Math.Sqrt(Math.Pow(v.A1, 2) + Math.Pow(v.A2, 2));
        }

        // equality vector
        public static bool operator ==(Vector lhs, Vector rhs)
        {
            return lhs.A1 == rhs.A1 && lhs.A2 == rhs.A2;
        }

        // negated equality vector
        public static bool operator !=(Vector lhs, Vector rhs)
        {
            return !(lhs == rhs);
        }

        public override bool Equals(object obj)
        {
            // Null or any non-Vector object compares unequal.
            if (!(obj is Vector))
                return false;

            return (Vector)obj == this;
        }

        // hash code
        public override int GetHashCode()
        {
            // Sums the component hashes, so equal vectors always get equal hashes.
            return this.A1.GetHashCode() + this.A2.GetHashCode();
        }

        // string display
        public override string ToString()
        {
            return string.Format("A1: {0} - A2: {1}", this.A1, this.A2);
        }
        #endregion

        // empty
        public static readonly Vector Empty = new Vector(0.0, 0.0);
    }
}
