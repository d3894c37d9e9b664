namespace DravoTec.WinForms.Gauge.CalculatedValues
{
    using System;
    using System.ComponentModel;
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.Primitives;
    using SysaVo.WinForms.Internal;

    /// <summary>
    /// The value of the indicator, which can be calculated according to a different indicator
    /// value in different ways. The calculation depends on the derived classes.
    /// The <see cref="CalculatedValue"/> has a source indicator and it changes its value according to the indicator.
    /// For example, the average of the minimum value and the maximum value cannot be less than the minimum value.</summary>
    public abstract class CalculatedValue : Value
    {
        [EldevexDocumentationAttribute(true)]
        protected abstract void NotifyValueChanged();

        private readonly IndicatorReference m_sourceValue;

        protected CalculatedValue(int innerGaugeIndex)
            : this(new IndicatorReference(new InnerGaugeIndicatorResolver(innerGaugeIndex)))
        {
        }

        protected CalculatedValue(int scaleIndex, int indicatorIndex)
            : this(new IndicatorReference(new IndexedIndicatorResolver(scaleIndex, indicatorIndex)))
        {
        }

        protected CalculatedValue(IIndicator value)
            : this(new IndicatorReference(new DirectIndicatorResolver(value)))
        {
        }

        private CalculatedValue(IndicatorReference value)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            m_sourceValue = value;
            // Subscribing here is safe before resolution because the reference only raises
            // ValueChanged after Resolve hooks the indicator.
            m_sourceValue.ValueChanged += sourceValue_ValueChanged;
        }

        [EldevexDocumentationAttribute(true)]
        protected void UpdateCalculatedValue(double newValue)
        {
            CurrentValue = newValue;
        }

        private void sourceValue_ValueChanged(object sender, EventArgs e)
        {
            // The new value is computed first, then whatever shows this value is told to redraw.
            NotifyValueChanged();
            if (m_targetValue is Indicator)
            {
                ((Indicator)m_targetValue).NotifyThatDisplayedValueHasChanged();
            }
            else if (m_targetValue != null)
            {
                // Any non-null target that is not an Indicator is assumed to be a DigitalPanel; another
                // type throws InvalidCastException here.
                var panel = (DigitalPanel)m_targetValue;
                panel.Invalidate();
            }
        }

        /// <summary>
        /// Gets the source value for calculating. The source value works as a reference, and each source change will change the calculated value.
        /// </summary>
        public IIndicator SourceValue
        {
            get
            {
                // Resolution is lazy: the first read resolves against the current target, so
                // index-based sources need TargetValue set before reading.
                if (!m_sourceValue.IsResolved)
                {
                    m_sourceValue.Resolve(m_targetValue);
                }
                return m_sourceValue.Reference;
            }
        }

        IIndicator m_targetValue;

        internal IIndicator TargetValue
        {
            get
            {
                return m_targetValue;
            }

            set
            {
                m_targetValue = value;
                // A reference resolves only once; setting a later target does not re-point the
                // source.
                if (!m_sourceValue.IsResolved)
                {
                    m_sourceValue.Resolve(value);

                    //we first set the target value and only after that we resolve the source or initialize it.
                    //At the moment the calculated value can resolve the values in the public way. If the user set the source value as a calculated value, it would be a recursion
                    if (m_sourceValue.Reference.Value is CalculatedValue)
                    {
                        throw new InvalidOperationException("The source value cannot have a calculated value.");
                    }
                }
            }
        }

        /// <summary>
        /// Releases all the resources used by this <see cref="CalculatedValue"></see>.
        /// </summary>
        public override void Dispose()
        {
            m_sourceValue.Dispose();
            m_targetValue = null;
            base.Dispose();
        }

        private interface IIndicatorResolver
        {
            IIndicator Resolve(IIndicator targetValue);
        }

        private class InnerGaugeIndicatorResolver : IIndicatorResolver
        {
            private readonly int m_innerGaugeIndex;

            public InnerGaugeIndicatorResolver(int innerGaugeIndex)
            {
                if (innerGaugeIndex < 0)
                {
                    throw new ArgumentException("The inner gauge index should be greater than or equal to zero.");
                }

                m_innerGaugeIndex = innerGaugeIndex;
            }

            public IIndicator Resolve(IIndicator targetValue)
            {
                if (targetValue == null)
                {
                    throw new ArgumentNullException("targetValue");
                }

                // Negative indexes are already rejected in the constructor, so only the upper
                // bound is checked here.
                if (m_innerGaugeIndex >= targetValue.RelatedGauge.InnerGauges.Count)
                {
                    throw new InvalidOperationException("The inner gauge is not valid.");
                }

                // Returns null when the inner gauge is not an IIndicator; Resolve then fails on
                // the event hookup.
                return targetValue.RelatedGauge.InnerGauges[m_innerGaugeIndex].GetInnerGauge() as IIndicator;
            }
        }

        private class IndexedIndicatorResolver : IIndicatorResolver
        {
            private readonly int m_scaleIndex;
            private readonly int m_indicatorIndex;

            public IndexedIndicatorResolver(int scaleIndex, int indicatorIndex)
            {
                if (scaleIndex < 0 || indicatorIndex < 0)
                {
                    throw new ArgumentException("Indexes should be greater than or equal to zero.");
                }

                m_scaleIndex = scaleIndex;
                m_indicatorIndex = indicatorIndex;
            }

            public IIndicator Resolve(IIndicator targetValue)
            {
                if (targetValue == null)
                {
                    throw new ArgumentNullException("targetValue");
                }

                var gauge = (Gauge)targetValue.RelatedGauge;
                // Both indexes are checked against the live gauge, so a missing scale or indicator
                // fails here rather than with an index error.
                if (m_scaleIndex >= gauge.GetScales().Count || m_indicatorIndex >= gauge.GetScale(m_scaleIndex).Indicators.Count)
                {
                    throw new InvalidOperationException("The source indicator is not valid.");
                }

                return gauge.GetScale(m_scaleIndex).Indicators[m_indicatorIndex];
            }
        }

        private class DirectIndicatorResolver : IIndicatorResolver
        {
            private readonly IIndicator m_indicator;

            public DirectIndicatorResolver(IIndicator indicator)
            {
                if (indicator == null)
                {
                    throw new ArgumentNullException("indicator");
                }

                m_indicator = indicator;
            }

            public IIndicator Resolve(IIndicator targetValue)
            {
                // The indicator was fixed at construction, so the target is ignored.
                return m_indicator;
            }
        }

        private class IndicatorReference : IDisposable
        {
            private bool m_isResolve;
            private IIndicator m_indicator;
            private readonly IIndicatorResolver m_resolver;

            public IndicatorReference(IIndicatorResolver resolver)
            {
                m_resolver = resolver;
                m_isResolve = false;
            }

            public void Resolve(IIndicator targetValue)
            {
                // Resolving twice would hook the indicator's event twice and double every
                // notification.
                if (IsResolved)
                {
                    throw new InvalidOperationException("The reference has already been resolved.");
                }
                m_indicator = m_resolver.Resolve(targetValue);
                m_isResolve = true;
                // Subscribed after the indicator is stored, so Dispose can always unhook what was
                // hooked.
                m_indicator.UnderlyingValueChanged += indicator_ValueChanged;
            }

            public event EventHandler ValueChanged;

            private void indicator_ValueChanged(object sender, EventArgs e)
            {
                if (ValueChanged != null)
                {
                    ValueChanged(this, e);
                }
            }

            public void Dispose()
            {
                // An unresolved reference never subscribed, so there is nothing to unhook.
                if (m_indicator != null)
                {
                    m_indicator.UnderlyingValueChanged -= indicator_ValueChanged;
                }
            }

            public bool IsResolved
            {
                get
                {
                    return m_isResolve;
                }
            }

            public IIndicator Reference { get { return m_indicator; } }
        }
    }

    /// <summary>
    /// The base class for <see cref="CalculatedValue"/> based on initial values (for example, <see cref="CalculatedValueMin"/> or <see cref="CalculatedValueAverage"/>).
    /// Every <see cref="CalculatedInitialValue"/> has its own initial value, and the calculated value changes according to the initial value and the source indicator's value.
    /// </summary>
    public abstract class CalculatedInitialValue : CalculatedValue
    {
        private readonly double m_initialValue;

        /// <summary>
        /// With no explicit initial value, the source's current value is the start.
        /// </summary>
        protected CalculatedInitialValue(IIndicator value)
            : this(value, value.NumericalValue)
        {
        }


        protected CalculatedInitialValue(IIndicator value, double initialValue)
            : base(value)
        {
            m_initialValue = initialValue;
            UpdateCalculatedValue(initialValue);
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected CalculatedInitialValue(int scaleIndex, int indicatorIndex, double initialValue)
            : base(scaleIndex, indicatorIndex)
        {
            m_initialValue = initialValue;
            UpdateCalculatedValue(initialValue);
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected CalculatedInitialValue(int innerGaugeIndex, double initialValue)
            : base(innerGaugeIndex)
        {
            m_initialValue = initialValue;
            UpdateCalculatedValue(initialValue);
        }

        public double InitialValue
        {
            get
            {
                return m_initialValue;
            }
        }
    }

    /// <summary>
    /// The special <see cref="CalculatedInitialValue"/> based on the minimum value of the initial value and the source indicator's value.
    /// The result value will be less than or equal to the initial value.
    /// </summary>
    public class CalculatedValueMin : CalculatedInitialValue
    {
        public CalculatedValueMin(IIndicator indicator, double initialValue) : base(indicator, initialValue) { }

        public CalculatedValueMin(IIndicator indicator)
            : base(indicator)
        {
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public CalculatedValueMin(int scaleIndex, int indicatorIndex, double initialValue)
            : base(scaleIndex, indicatorIndex, initialValue)
        {
        }

        [HiddenAPI]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public CalculatedValueMin(int innerGaugeIndex, double initialValue)
            : base(innerGaugeIndex, initialValue)
        {
        }

        protected override void NotifyValueChanged()
        {
            // CurrentValue only goes down: with a current 5 and a source 3 it becomes 3, and a
            // later 8 leaves it at 3.
            UpdateCalculatedValue(Math.Min(SourceValue.NumericalValue, CurrentValue));
        }
    }

    /// <summary>
    /// The special <see cref="CalculatedInitialValue"/> based on the maximum value of the initial value and the source indicator's value.
    /// The result value will be greater than or equal to the initial value.
    /// </summary>
    public class CalculatedValueMax : CalculatedInitialValue
    {
        public CalculatedValueMax(IIndicator indicator, double initialValue) : base(indicator, initialValue) { }

        public CalculatedValueMax(IIndicator indicator)
            : base(indicator)
        {
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueMax(int scaleIndex, int indicatorIndex, double initialValue)
            : base(scaleIndex, indicatorIndex, initialValue)
        {
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueMax(int innerGaugeIndex, double initialValue)
            : base(innerGaugeIndex, initialValue)
        {
        }

        protected override void NotifyValueChanged()
        {
            // CurrentValue only goes up: with a current 5 and a source 8 it becomes 8, and a later
            // 2 leaves it at 8.
            UpdateCalculatedValue(Math.Max(SourceValue.NumericalValue, CurrentValue));
        }
    }

    /// <summary>
    /// The special <see cref="CalculatedValue"/>, which equals to the source indicator's value.
    /// </summary>
    public class CalculatedValueLink : CalculatedValue
    {
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueLink(int scaleIndex, int indicatorIndex)
            : base(scaleIndex, indicatorIndex)
        {
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueLink(int innerGaugeIndex)
            : base(innerGaugeIndex)
        {
        }

        public CalculatedValueLink(IIndicator indicator)
            : base(indicator)
        {
        }

        protected override void NotifyValueChanged()
        {
            UpdateCalculatedValue(SourceValue.NumericalValue);
        }
    }

    /// <summary>
    /// The special <see cref="CalculatedInitialValue"/> based on the result of the average of the initial value and the number of changes of the source indicator's value.
    /// </summary>
    public class CalculatedValueAverage : CalculatedInitialValue
    {
        private int m_sampleSize;
        private int m_initialSampleSize;

        public CalculatedValueAverage(IIndicator indicator, double initialValue, int initialSampleSize)
            : base(indicator, initialValue)
        {
            SetInitialSampleSize(initialSampleSize);
        }

        void SetInitialSampleSize(int initialSampleSize)
        {
            // At least one sample is needed so the current value counts as one weighted sample;
            // zero would ignore it in the first average.
            if (initialSampleSize < 1)
                throw new ArgumentException("The initial sample size whould be greater than or equal to one.", "initialSampleSize");
            m_initialSampleSize = m_sampleSize = initialSampleSize;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueAverage(IIndicator indicator)
            : this(indicator, indicator.NumericalValue, 1)
        {
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueAverage(int scaleIndex, int indicatorIndex, double initialValue, int initialSampleSize)
            : base(scaleIndex, indicatorIndex, initialValue)
        {
            SetInitialSampleSize(initialSampleSize);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public CalculatedValueAverage(int innerGaugeIndex, double initialValue, int initialSampleSize)
            : base(innerGaugeIndex, initialValue)
        {
            SetInitialSampleSize(initialSampleSize);
        }

        /// <summary>
        /// Gets the number of samples.
        /// </summary>
        [Browsable(false)]
        public int CurrentSampleSize
        {
            get { return m_sampleSize; }
        }

        /// <summary>
        /// Gets the initial number of samples.
        /// </summary>
        public int InitialSampleSize
        {
            get { return m_initialSampleSize; }
        }

        protected override void NotifyValueChanged()
        {
            // Running average: the current value stands for m_sampleSize samples. With an average
            // of 10 over 2 samples and a new 16, the result is (10×2+16)/3 = 12, and the count
            // becomes 3.
            UpdateCalculatedValue((CurrentValue * CurrentSampleSize + SourceValue.NumericalValue) / (m_sampleSize + 1));
            // The count rises only after the average that used the old count.
            m_sampleSize++;
        }
    }
}
