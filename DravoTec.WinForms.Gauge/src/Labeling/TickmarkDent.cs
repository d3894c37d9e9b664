using System;

using DravoTec.WinForms.Gauge;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Tree;

namespace DravoTec.WinForms.Gauge.Labeling {
    /// <summary>
    /// Represents the intersection between a tickmark and a scale.
    /// </summary>
    internal sealed class TickmarkDent : IComparable, ILabeledElementContainer {
        private readonly Tickmark m_tickmark;
        private readonly double m_value;   
        private readonly float m_coordinate;
        private TickmarkHitZoneTarget m_target;
        private float m_horizontalOffset;


        /// <summary>
        /// The coordinate comes from the scale of the tickmark's related section, so that section
        /// and its scale must be set before construction.
        /// </summary>
        internal TickmarkDent(Tickmark tickmark, double value) 
            : this(tickmark, value, tickmark.RelatedBaseSection.RelatedScale.GetCoordinate(value)) {
        }

        internal TickmarkDent(Tickmark tickmark, double value, float coordinate) {
            m_tickmark = tickmark;
            m_coordinate = coordinate;
            m_value = value;
        }

        /// <summary>
        /// Returns the string representation of the TickmarkDent.
        /// </summary>		
        public override string ToString() {
            return string.Format("{0} (Value: {1} - Range: {2})", Tickmark, Value, Range);
        }

        /// <summary>
        /// <see cref="ILabeledElementContainer.Tickmark"/> 
        /// </summary>  		
        public Tickmark Tickmark {
            get {
                return m_tickmark;
            }
        }

        /// <summary>
        /// The value represented by this TickmarkDent.
        /// </summary>		
        public double Value {
            get {
                return m_value;
            }
        }

        /// <summary>
        /// Returns the Range where this TickmarkDent exists.
        /// </summary>		
        public BaseSection Range {
            get {
                return m_tickmark.RelatedBaseSection;
            }
        }

        /// <summary>
        /// Returns the coordinate (normalized between 0 and 1) of this
        /// tickmark.
        /// </summary>		
        public float Coordinate {
            get {
                return m_coordinate;
            }
        }

        /// <summary>
        /// Returns or creates the target associated with this TickmarkDent.
        /// </summary>		
        public TickmarkHitZoneTarget Target {
            get {
                if (m_target == null) {
                    // Created lazily and cached, so every leaf from this dent shares one hit zone
                    // target.
                    m_target = new TickmarkHitZoneTarget(Tickmark, Value);
                }
                return m_target;
            }
        }

        /// <summary>
        /// Calls Tickmark.CreateTickmarkLeaf and returns the value.
        /// </summary>
        /// <returns>
        /// The object returned from <see cref="Tickmark.CreateTickmarkLeaf"/>.
        /// </returns>		
        public GraphicalLeaf CreateLeaf() {
            return Tickmark.CreateTickmarkLeaf(Target);
        }

        int IComparable.CompareTo(object obj) {
            // Dents sort by Value only; Sort on a list holding other types throws here.
            if (!(obj is TickmarkDent)) {
                throw new ArgumentException("obj is not of a valid type.");
            }

            TickmarkDent dentObj = (TickmarkDent)obj;
            // Equal values compare as 0 even for different tickmarks, so their relative order
            // after sorting is not fixed.
            return this.Value.CompareTo(dentObj.Value);
        }

        public void SetHorizontalOffset(float horizontalOffset) {
            m_horizontalOffset = horizontalOffset;
        }

        public float HorizontalOffset {
            get {
                return m_horizontalOffset;
            }
        }

        public ILabeledElement LabeledElement {
            get {
                return Tickmark; 
            }
        }
    }
}
