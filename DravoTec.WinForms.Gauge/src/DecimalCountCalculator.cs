/*
 * Works out from a value's invariant fixed-point text how many digits it has before the decimal
 * point, or, for values below one, how many places after it, as a signed count. Compute runs
 * lazily on the first read of either property and caches both counts. It always leaves them
 * non-negative, so later reads reuse them.
 */
using System;

namespace DravoTec.WinForms.Gauge
{
    internal sealed class DecimalCountCalculator
    {
        public const int c_maxDecimalCountInFormat = 50;
        /// <summary>
        /// A negative count means not yet computed, which NeedToBeComputed checks.
        /// </summary>
        const int c_defaultDecimalCount = -1;

        int m_decimalsAfterZero = c_defaultDecimalCount;
        int m_decimalsBeforeZero = c_defaultDecimalCount;
        readonly object m_value;

        readonly DecimalCountCalculatorOption m_option;

        public DecimalCountCalculator(object value) : this(value, DecimalCountCalculatorOption.CountZeroOnly)
        {
        }

        public DecimalCountCalculator(object value, DecimalCountCalculatorOption option)
        {
            m_value = value;
            m_option = option;
        }

        bool NeedToBeComputed
        {
            get { return m_decimalsBeforeZero < 0 || m_decimalsAfterZero < 0; }
        }

        void Compute()
        {
            string numberFormat = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{{0:f{0}}}", c_maxDecimalCountInFormat);
            string numberStr = String.Format(System.Globalization.CultureInfo.InvariantCulture, numberFormat, m_value);
            // Stripping the sign and the leading and trailing zeros leaves only the significant
            // digits and the point; for 0.005, "0.00500…" becomes ".005".
            string trimmedNumbersString = numberStr.TrimStart('-').Trim('0');

            m_decimalsBeforeZero = 0;
            m_decimalsAfterZero = 0;
            bool afterZero = false;
            foreach (char c in trimmedNumbersString)
            {
                switch (c)
                {
                    case '-':
                        break;

                    case '.':
                        afterZero = true;
                        break;

                    default:
                        if (afterZero)
                        {
                            m_decimalsAfterZero++;
                            // With CountZeroOnly, counting stops at the first non-zero fraction
                            // digit, so .005 counts 3 and 10.25 counts 1.
                            if (c != '0' && m_option == DecimalCountCalculatorOption.CountZeroOnly)
                            {
                                return;
                            }
                        }
                        else
                        {
                            m_decimalsBeforeZero++;
                        }
                        break;
                }
            }
        }

        public int DecimalCount
        {
            get
            {
                if (NeedToBeComputed)
                {
                    Compute();
                }

                // Values with an integer part report its digit count, so 123.45 gives 3. Otherwise
                // the fraction count is negated, so 0.005 gives -3 and zero gives 0.
                if (m_decimalsBeforeZero > 0)
                {
                    return m_decimalsBeforeZero;
                }

                return -m_decimalsAfterZero;
            }
        }

        public int DecimalCountAfterZero
        {
            get
            {
                if (NeedToBeComputed)
                {
                    Compute();
                }

                return -m_decimalsAfterZero;
            }
        }
    }
}
