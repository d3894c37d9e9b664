using System;
using System.Collections;

namespace DravoTec.WinForms.Gauge.Customization {
    /// <summary>
    /// Represents the mapping between each supported character and their pixel representations.
    /// </summary>
    public sealed class DigitalMapping : ICloneable {
        /// <summary>
        /// Maps each char to a bool[] of exactly m_definitionLength entries, with one flag for each
        /// segment.
        /// </summary>
        private readonly Hashtable m_hash;
        private readonly int m_definitionLength;
        internal DigitalMapping(DigitalMapping mapping) : this(mapping.m_hash, mapping.DefinitionLength){
        }

        internal DigitalMapping(Hashtable hash, int definitionLength) {
            m_definitionLength = definitionLength;
            // The table is cloned so that the caller's table and this mapping do not share
            // membership. The arrays inside are not copied here.
            m_hash = (Hashtable) hash.Clone();
        }

        /// <summary>
        /// Creates a new object that is a copy of the current instance.
        /// </summary>
        /// <returns>
        /// A new object that is a copy of this instance.
        /// </returns>
        /// <filterpriority>2</filterpriority>
        public object Clone() {
            return new DigitalMapping(this);
        }

        /// <summary>
        /// Clears this instance.
        /// </summary>
        public void Clear() {
            m_hash.Clear();
        }

        /// <summary>
        /// Gets a the representation for the specified character.
        /// </summary>
        public bool[] this[char c] {
            get {
                object o = m_hash[c];
                if (o is bool[]) {
                    bool[] b = (bool[]) o;

                    // An entry of the wrong length can only come from the constructor's table, so
                    // it is reported when it is read.
                    if (b.Length != m_definitionLength) {
                        throw new ArgumentException("The size of the definition is invalid. The mapping may be corrupted");
                    }

                    // A copy is returned, so callers cannot change the stored definition.
                    return (bool[]) b.Clone();
                }

                return null;
            }
            set {
                // Assigning null removes the character, and reading a character that is not mapped
                // returns null.
                if (value == null) {
                    m_hash.Remove(c);
                    return;
                }

                if (value.Length != DefinitionLength) {
                    throw new ArgumentException(String.Format("The definition should be of size: \"{0}\".", DefinitionLength));
                }

                // A copy is stored so later changes to the caller's array have no effect on the
                // mapping.
                m_hash[c] = value.Clone();
            }
        }

        /// <summary>
        /// Gets the number of mapped characters.
        /// </summary>
        /// <value>The count.</value>
        public int Count {
            get {
                return m_hash.Count;
            }
        }

        /// <summary>
        /// Gets the length of the character definitions.
        /// </summary>
        /// <value>The length of the character definitions.</value>
        public int DefinitionLength {
            get {
                return m_definitionLength;
            }
        }
    }
}
