using System;
using System.Collections;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Internal
{
    /// <summary>
    /// Summary description for DelayedReferenceTypeConverter.
    /// </summary>
    public class DelayedReferenceTypeConverter : System.ComponentModel.ExpandableObjectConverter
    {
        /// <summary>
        /// Returns whether this converter can convert to the specified type.
        /// </summary>
        public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, Type destinationType)
        {
            // Lets the designer serializer emit references as constructor calls.
            if (destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor))
                return true;
            return base.CanConvertTo (context, destinationType);
        }
		
        /// <summary>
        /// Converts the specified instance to an instance descriptor.
        /// </summary>
        public override object ConvertTo(System.ComponentModel.ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(System.ComponentModel.Design.Serialization.InstanceDescriptor))
            {
                // Always uses the parameterless constructor with no arguments and marks the
                // description incomplete, so property values must be written separately
                // afterwards.
                ConstructorInfo ci = value.GetType().GetConstructor(new Type[] { });
                return new System.ComponentModel.Design.Serialization.InstanceDescriptor(ci, new object[] { }, false);
            }
            else
                return base.ConvertTo (context, culture, value, destinationType);
        }
    }


	/// <summary>
	/// Collection of DelayedReference classes
	/// </summary>
	public sealed class DelayedReferenceCollection : System.Collections.CollectionBase
	{
        /// <summary>
        /// DelayedReferenceCollection class constructor.
        /// </summary>
		internal DelayedReferenceCollection()
		{

		}

		/// <summary>
		/// Adds a reference to the collection.
		/// </summary>
		/// <param name="reference">Reference to add.</param>
		/// <returns>
		/// Index in the collection.
		/// </returns>
		public int Add(BaseDelayedReference reference)
		{
			// Returns the position at which the reference was stored.
			return List.Add(reference);
		}

		public BaseDelayedReference this[int index]
		{
			get 
			{ 
				// An entry that is not a BaseDelayedReference reads as null.
				return this.List[index] as BaseDelayedReference;
			}
		}

		/// <summary>
		/// Removes a reference from the collection.
		/// </summary>
		/// <param name="reference">Reference to remove.</param>
		public void Remove(BaseDelayedReference reference)
		{
			List.Remove(reference);
		}

		/// <summary>
		/// Gets an index of a reference in the collection.
		/// </summary>
		/// <param name="reference">Reference to get index in the collection.</param>
		/// <returns>
		/// Index of a reference.
		/// </returns>
		public int IndexOf(BaseDelayedReference reference)
		{
			return List.IndexOf(reference);
		}
	}
}
