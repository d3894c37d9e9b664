/*
 * Records layout adjustments for a fixed array of dents and raises a dirty flag whenever one
 * actually changes something. Shrinking the pending font factor or changing a dent's horizontal
 * offset sets the flag; ResetDirtyFlag clears it and folds the pending factor into the accumulated
 * one.
 */
using System.Collections;

namespace DravoTec.WinForms.Gauge.Labeling { 
    internal sealed class TickmarkDentSet : IEnumerable { 
        private const int c_defaultFontSizeFactor = 1;

        private readonly TickmarkDent[] m_dents;
        private Hashtable m_tickmarkDentHash;
        private bool m_dirty;
        private float m_lastMultiplicationFactor = 1f;
        private float m_currentMultiplicationFactor = 1f;

        public TickmarkDentSet(TickmarkDent[] dents) {
            m_dents = dents;
        }

        private void BuildTickmarkDentHash() {
            m_tickmarkDentHash = new Hashtable();

            foreach (TickmarkDent dent in m_dents) {
                m_tickmarkDentHash[dent.Value] = dent;
            }
        }

        /// <summary>
        /// Lookup needs an exact match on Value and returns null if none matches; when dents share
        /// a Value, only the last one in the array is reachable.
        /// </summary>
        private TickmarkDent GetTickmarkDent(double value) {
            if (m_tickmarkDentHash == null) {
                BuildTickmarkDentHash();
            }
            return m_tickmarkDentHash[value] as TickmarkDent;
        }

        public bool IsDirty {
            get {
                return m_dirty;
            }
        }

        /// <summary>
        /// Example: accumulated 1 and pending 0.8 give 0.8; a later pending 0.5 then gives 0.4.
        /// </summary>
        public void ResetDirtyFlag() {            
            m_dirty = false;
            m_lastMultiplicationFactor *= m_currentMultiplicationFactor;
            m_currentMultiplicationFactor = 1f;
        }

        public float FontSizeFactorBeforeReset {
            get {
                return m_lastMultiplicationFactor;
            }
        }

        /// <summary>
        /// Only a factor below the pending one is kept: starting from 1, calls with 0.9, 1.2 and
        /// 0.7 leave 0.7.
        /// </summary>
        public void MultiplyFontSizeFactorBy(float multiplyFactor) {            
            if (multiplyFactor < m_currentMultiplicationFactor) {
                m_currentMultiplicationFactor = multiplyFactor;
                m_dirty = true;
            }
        }

        public void SetHorizontalOffset(double value, float horizontalOffset) {
            TickmarkDent dent = GetTickmarkDent(value);

            // Rewriting the same offset leaves the flag unchanged.
            if (dent.HorizontalOffset != horizontalOffset) {
                dent.SetHorizontalOffset(horizontalOffset);
                m_dirty = true;
            }
        }

        public bool IsHorizontalOffsetModified(double value) {
            TickmarkDent dent = GetTickmarkDent(value);
            return dent.HorizontalOffset != 0;
        }

        public IEnumerator GetEnumerator() {
            return m_dents.GetEnumerator();
        }
    }
}
