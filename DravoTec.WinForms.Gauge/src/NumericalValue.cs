using System;
using DravoTec.WinForms.Gauge.Primitives;
using System.Globalization;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// This type is obsolete. Please use object.
	/// </summary>
	[Obsolete("The property \"Value\" of the Indicator now returns an object instead of a value. In VB.NET 1.x, the implicit conversion operator is not supported. Therefore, it used to be necessary to write \"indicator.Value = new NumericalValue(10)\" instead of \"indicator.Value = 10\". Now, the VB.NET 1.x users can write \"indicator.Value = 20\". \"20\" will be boxed as an object.")]
	public sealed class NumericalValue : Value
	{
		#region Constants

		/// <summary>
		/// NumberStyles.Any allows signs, thousands separators, currency symbols and exponents, so
		/// "$1,000.5" parses when the culture matches.
		/// </summary>
		private const NumberStyles c_defaultNumberStyles = NumberStyles.Any;
		private const string c_underlyingValueKey = "UnderlyingValue";
		#endregion

		#region Fields

		/// <summary>
		/// The underlying unmodified value
		/// </summary>
		private object m_value;
		#endregion

		#region Constructors
		
		/// <summary>
		/// Constructs an instance with the specified initial value.
		/// </summary>
		/// <param name="value">The current value of the <see cref="NumericalValue"/> </param>
		/// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
		/// <param name="throwExceptionInsteadOfNullValue">Pass true if you want to get a <see cref="ArgumentNullException"/> instead of <see cref="NullValue"/> when <paramref name="value"/> is null.</param>
		public NumericalValue(object value, double nullValue, bool throwExceptionInsteadOfNullValue) : this(value, ParseToDouble(value, nullValue, throwExceptionInsteadOfNullValue), nullValue)
		{            
		}

		/// <summary>
		/// Constructs an instance with the specified initial value.
		/// </summary>
		/// <param name="value">The current value of the <see cref="NumericalValue"/> </param>
		private NumericalValue(object value, double doubleValue, double nullValue)
        {
			// The parsed double is what gets drawn; the original object is kept apart in m_value.
			CurrentValue = doubleValue;
			m_value = value;
			NullValue = nullValue;
		}

        /// <summary>
        /// Constructs an instance with <c>50d</c>.
        /// </summary>
        public NumericalValue()
            : this(50d, 0d, false)
        {
        }

		#region Static methods
		/// <summary>
		/// Converts the representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The value to convert.</param>
		/// <returns>The result <see cref="NumericalValue"/> value of the conversion.</returns>
		public static NumericalValue Parse(object value)
		{
			return Parse(value, 0d, c_defaultNumberStyles);
		}

		/// <summary>
		/// Converts the representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The value to convert.</param>
		/// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
        public static NumericalValue Parse(object value, double nullValue)
		{
			return Parse(value, nullValue, c_defaultNumberStyles);
		}

		/// <summary>
		/// Converts the string representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The string representation of the number to convert.</param>
		/// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
        /// <param name="numberStyles">A <see cref="NumberStyles"/> value indicating the permitted format of <paramref name="value"/>.</param>
		/// <returns>The result <see cref="NumericalValue"/> value of the conversion.</returns>
		public static NumericalValue Parse(object value, double nullValue,  NumberStyles numberStyles)
		{
            return Parse(value, nullValue, numberStyles, null, false);
		}

		/// <summary>
		/// Converts the representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The value to convert.</param>
		/// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
		/// <param name="provider">An <see cref="IFormatProvider"/> interface implementation that supplies culture-specific formatting information about <paramref name="value"/>.</param>
		/// <returns>The result <see cref="NumericalValue"/> value of the conversion.</returns>
		public static NumericalValue Parse(object value, double nullValue, IFormatProvider provider)
		{
			return Parse(value, nullValue, c_defaultNumberStyles, provider, false);
		}

        /// <summary>
        /// Converts the string representation of a number to its <see cref="NumericalValue"/> 
        /// equivalent.
        /// </summary>
        /// <param name="value">The string representation of the number to convert.</param>
        /// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
        /// <param name="numberStyles">A <see cref="NumberStyles"/> value indicating the permitted format of <paramref name="value"/>.</param>
        /// <param name="provider">An <see cref="IFormatProvider"/> interface implementation that supplies culture-specific formatting information about <paramref name="value"/>.</param>
        /// <returns>The result <see cref="NumericalValue"/> value of the conversion.</returns>
        public static NumericalValue Parse(object value, double nullValue, NumberStyles numberStyles, IFormatProvider provider, bool throwExceptionInsteadOfNullValue)
        {
            // Parsing happens before construction so a failing input throws and no instance is
            // created.
            double doubleValue = ParseToDouble(value, nullValue, numberStyles, provider, throwExceptionInsteadOfNullValue);
            return new NumericalValue(value, doubleValue, nullValue);
        }

		/// <summary>
		/// Converts the string representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The string representation of the number to convert.</param>
		/// <param name="result">[out]The result <see cref="NumericalValue"/> value of the conversion.</param>
		/// <returns>True if the parsing succeeded. Otherwise, false.</returns>
		public static bool TryParse(object value, out NumericalValue result)
		{
			return TryParse(value, c_defaultNumberStyles, out result); 
		}

		/// <summary>
		/// Converts the string representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The string representation of the number to convert.</param>
		/// <param name="numberStyles">A <see cref="NumberStyles"/> value indicating the permitted format of <paramref name="value"/>.</param>
		/// <param name="result">[out]The result <see cref="NumericalValue"/> value of the conversion.</param>
		/// <returns>True if the parsing succeeded. Otherwise, false.</returns>
		public static bool TryParse(object value, NumberStyles numberStyles, out NumericalValue result)
		{
            return TryParse(value, numberStyles, null, out result); 
		}

		/// <summary>
		/// Converts the representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The string representation of the number to convert.</param>
		/// <param name="provider">An <see cref="IFormatProvider"/> interface implementation that supplies culture-specific formatting information about <paramref name="value"/>.</param>
		/// <param name="result">[out]The result <see cref="NumericalValue"/> value of the conversion.</param>
		/// <returns>True if the parsing succeeded. Otherwise, false.</returns>
		public static bool TryParse(object value, IFormatProvider provider, out NumericalValue result)
		{
			return TryParse(value, c_defaultNumberStyles, provider, out result); 
		}

		/// <summary>
		/// Converts the string representation of a number to its <see cref="NumericalValue"/> equivalent.
		/// </summary>
		/// <param name="value">The string representation of the number to convert.</param>
		/// <param name="numberStyles">A <see cref="NumberStyles"/> value indicating the permitted format of <paramref name="value"/>.</param>
		/// <param name="provider">An <see cref="IFormatProvider"/> interface implementation that supplies culture-specific formatting information about <paramref name="value"/>.</param>
		/// <param name="result">[out]The result <see cref="NumericalValue"/> value of the conversion.</param>
		/// <returns>True if the parsing succeeded. Otherwise, false.</returns>
		public static bool TryParse(object value, NumberStyles numberStyles, IFormatProvider provider, out NumericalValue result)
		{
			try
			{
				// The throwing mode is forced so a null or empty input reports failure instead of
				// returning the null value 0.
				result = Parse(value, 0d, numberStyles, provider, true);
				return true;
			}
			catch
			{
				// Any exception, including format and overflow errors from double.Parse, becomes a
				// false result with a null out value.
				result = null;
				return false;
			}
		}
		#endregion
		#endregion

		#region helper functions

		/// <summary>
		/// Converts the representation of a number to its <see cref="Double"/> equivalent.
		/// </summary>
		/// <param name="value">The value to convert.</param>
		/// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
		/// <returns>The result <see cref="Double"/> value of the conversion.</returns>
		private static double ParseToDouble(object value, double nullValue, bool throwExceptionInsteadOfNullValue)
		{
			return ParseToDouble(value, nullValue, c_defaultNumberStyles, null, throwExceptionInsteadOfNullValue);
		}

		/// <summary>
		/// Converts the string representation of a number to its <see cref="Double"/> equivalent.
		/// </summary>
		/// <param name="value">The string representation of the number to convert.</param>
		/// <param name="nullValue">A number that represents a null value and that will be used for drawing if the input value is null</param>
        /// <param name="numberStyles">A <see cref="NumberStyles"/> value indicating the permitted format of <paramref name="value"/>.</param>
        /// <param name="provider">An <see cref="IFormatProvider"/> interface implementation that supplies culture-specific formatting information about <paramref name="value"/>.</param>
		/// <returns>The result <see cref="Double"/> value of the conversion.</returns>
		private static double ParseToDouble(object value, double nullValue, NumberStyles numberStyles, IFormatProvider provider, bool throwExceptionInsteadOfNullValue)
		{
			// A null input either throws or maps to nullValue; it is never parsed.
			if (value == null)
			{
                if (throwExceptionInsteadOfNullValue)
                {
                    throw new ArgumentNullException("Value cannot be null");
                }
                else
                {
			        return nullValue;
                }
			}
            double doubleValue = 0;
            // Common numeric types are converted directly, which skips culture-dependent string
            // formatting and parsing.
            if (value is double)

            {
                doubleValue = (double)value;

            }

            else if (value is int)

            {
                // Types not listed here, such as long or decimal, go through the string path
                // below.
                doubleValue = (int)value;
            }

            else if (value is short)

            {

                doubleValue = (short)value;

            }

            else if (value is float)

            {

                doubleValue = (float)value;

            }

            else
            {

                string stringValue = null;
                try
                {
                    // Other values are formatted with the provider first so the text matches the
                    // culture used to parse it back.
                    stringValue = (provider != null) ? string.Format(provider, "{0}", value) : string.Format("{0}", value);
                }
                catch
                {
                    // If provider-based formatting throws, plain ToString is used instead.
                    stringValue = value.ToString();
                }

                // A value that formats to an empty string is treated like null.
                if (string.IsNullOrEmpty(stringValue))
                {
                    if (throwExceptionInsteadOfNullValue)
                    {
                        throw new ArgumentNullException("Value cannot be null");
                    }
                    else
                    {
                        return nullValue;
                    }
                }

                if (provider == null)
                {
                    // Without a provider, double.Parse uses the current culture; for example "1,5"
                    // is 1.5 in a comma-decimal culture but 15 under NumberStyles.Any in an
                    // invariant culture.
                    doubleValue = double.Parse(stringValue, numberStyles);
                }
                else
                {
                    doubleValue = double.Parse(stringValue, numberStyles, provider);
                }

            }
			return doubleValue;
		}
		#endregion

        #region Properties

        /// <summary>
        /// Gets the unmodified underlying value. Internal use only.
        /// </summary>
        internal object UnderlyingValue
        {
            get
            {
                // Returns the object exactly as passed in, before any conversion to double.
                return m_value;
            }
        }
        #endregion

        #region Methods

        /// <summary>
        /// Returns the text representation of this object. Internal use only.
        /// </summary>
        /// <returns>A string</returns>
        public override string ToString()
        {
            // Uses the current culture, so 1.5 shows as "1,5" where the comma is the decimal
            // separator.
            return string.Format("{0}", this.CurrentValue);
        }
        #endregion
    }
}
