/*
 * Supplies lists of bindable-property descriptors for a gauge from several sources, all behind
 * IBindablePropertyProvider. The empty provider returns none. The run-time provider walks the
 * gauge, its scales, each scale's indicators, sections and strips, and each inner gauge, and turns
 * every data-bindable property it finds through TypeDescriptor into a delayed reference wrapped in
 * a descriptor. The serialized provider wraps the references already stored in the gauge's
 * BeforeDataBinding collection. The composite provider returns the serialized list followed by the
 * run-time list, so callers see both sources in one array.
 */
namespace DravoTec.WinForms.Gauge {
  using Customization;
  using Internal;
  using Primitives;
  using System;
  using System.Collections;
  using System.ComponentModel;
  using System.Reflection;

  internal class EmptyBindablePropertyProvider : IBindablePropertyProvider {
#pragma warning disable IDE1006
    /// <summary>
    /// Shared instance; the private constructor below makes this field the only way to get one.
    /// </summary>
    public static EmptyBindablePropertyProvider Empty = new EmptyBindablePropertyProvider();
#pragma warning restore IDE1006

    private EmptyBindablePropertyProvider() {
    }

    BindablePropertyDescriptor[] IBindablePropertyProvider.GetBindableProperties() {
      // A fresh zero-length array on each call, so callers can iterate the result without a null
      // check.
      return new BindablePropertyDescriptor[0];
    }
  }

  internal class RunTimeBindablePropertyProvider : IBindablePropertyProvider {
    private readonly BaseGauge m_gauge;

    public RunTimeBindablePropertyProvider(BaseGauge gauge) {
      m_gauge = gauge;
    }

    /// <summary>
    /// Keeps only the properties ShareUtils.IsDataBindable accepts, in the order TypeDescriptor
    /// reports them; a type with none yields an empty array.
    /// </summary>
    public static PropertyDescriptor[] GetBindableProperties(Type elementType) {
      ArrayList properties = new ArrayList();
      PropertyDescriptorCollection allProperties = TypeDescriptor.GetProperties(elementType);
      foreach (PropertyDescriptor property in allProperties) {
        if (ShareUtils.IsDataBindable(property)) {
          properties.Add(property);
        }
      }
      return (PropertyDescriptor[])properties.ToArray(typeof(PropertyDescriptor));
    }

    /// <summary>
    /// Builds one DirectDelayedReference per bindable property per element, for each indicator,
    /// section and strip of the scale, addressed by scale index and element index. For example, a
    /// scale with 2 indicators and 3 bindable Indicator properties yields 6 indicator references.
    /// </summary>
    private static ArrayList GetDelayedReferencesForScaleElement(Scale scale) {
      ArrayList delayedReferences = new ArrayList();
      foreach (DelayedReferenceType type in new DelayedReferenceType[] { DelayedReferenceType.Indicator, DelayedReferenceType.Section, DelayedReferenceType.Strip }) {
        int elementsCount;
        Type scaleElementType;
        switch (type) {
          case DelayedReferenceType.Indicator:
            elementsCount = scale.Indicators.Count;
            scaleElementType = typeof(Indicator);
            break;
          case DelayedReferenceType.Section:
            elementsCount = scale.Sections.Count;
            scaleElementType = typeof(Section);
            break;
          case DelayedReferenceType.Strip:
            elementsCount = scale.GetStripes().Count;
            scaleElementType = typeof(Strip);
            break;
          default:
            // Not reached for the three kinds in the array above; it lets the compiler see both
            // locals as assigned.
            throw new ArgumentException(type + " is not a valid type for a scale element");
        }

        // The cast throws InvalidCastException when the scale's RelatedGauge is not a Gauge.
        int scaleIndex = ((Gauge)scale.RelatedGauge).GetScales().IndexOf(scale);
        for (int index = 0; index < elementsCount; index++) {
          foreach (PropertyDescriptor property in GetBindableProperties(scaleElementType)) {
            delayedReferences.Add(new DirectDelayedReference(type, property.Name, scaleIndex, index, GetInnerGaugeIndex(scale)));
          }
        }
      }
      return delayedReferences;
    }

    /// <summary>
    /// Returns -1 for a gauge with no outer gauge, otherwise the position of its RelatedInnerGauge
    /// in the outer gauge's InnerGauges, so references can tell which gauge they address.
    /// </summary>
    private static int GetInnerGaugeIndex(IElement element) {
      BaseGauge gauge = element.RelatedGauge;
      if (gauge.OuterGauge == null) {
        return -1;
      }
      return gauge.OuterGauge.InnerGauges.IndexOf(gauge.RelatedInnerGauge);
    }

    private static ArrayList GetDelayedReferences(BaseGauge gauge) {
      ArrayList delayedReferences = new ArrayList();
      // Gauge-level references are made only for a gauge that has an outer gauge; a top-level
      // gauge contributes none here.
      if (gauge.OuterGauge != null) {
        foreach (PropertyDescriptor property in GetBindableProperties(gauge.GetType())) {
          delayedReferences.Add(new DirectDelayedReference(DelayedReferenceType.Gauge, property.Name, -1, -1, GetInnerGaugeIndex(gauge)));
        }
      }
      if (gauge is Gauge) {
        // Main references carry only the inner-gauge index, with no scale or element index.
        foreach (PropertyDescriptor property in GetBindableProperties(typeof(Indicator))) {
          delayedReferences.Add(new MainDelayedReference(DelayedReferenceType.Indicator, property.Name, GetInnerGaugeIndex(gauge)));
        }
        foreach (PropertyDescriptor property in GetBindableProperties(typeof(Scale))) {
          delayedReferences.Add(new MainDelayedReference(DelayedReferenceType.Scale, property.Name, GetInnerGaugeIndex(gauge)));
        }
        // For each scale, its element references come first, then its scale-level references with
        // element index -1.
        foreach (Scale scale in ((Gauge)gauge).GetScales()) {
          delayedReferences.AddRange(GetDelayedReferencesForScaleElement(scale));
          foreach (PropertyDescriptor property in GetBindableProperties(typeof(Scale))) {
            delayedReferences.Add(new DirectDelayedReference(DelayedReferenceType.Scale, property.Name, ((Gauge)gauge).GetScales().IndexOf(scale), -1, GetInnerGaugeIndex(scale)));
          }
        }
      }
      return delayedReferences;
    }

    /// <summary>
    /// Gathers references for this gauge and then for each inner gauge, but every descriptor is
    /// created against m_gauge, the gauge that owns this provider.
    /// </summary>
    BindablePropertyDescriptor[] IBindablePropertyProvider.GetBindableProperties() {
      ArrayList properties = new ArrayList();
      foreach (BaseDelayedReference delayedReference in GetDelayedReferences(m_gauge)) {
        properties.Add(new BindablePropertyDescriptor(delayedReference, m_gauge));
      }
      foreach (InnerBaseGauge gauge in m_gauge.InnerGauges) {
        foreach (BaseDelayedReference delayedReference in GetDelayedReferences(gauge.GetInnerGauge())) {
          properties.Add(new BindablePropertyDescriptor(delayedReference, m_gauge));
        }
      }
      return (BindablePropertyDescriptor[])properties.ToArray(typeof(BindablePropertyDescriptor));
    }
  }

  internal class SerializedBindablePropertyProvider : IBindablePropertyProvider {
    private readonly BaseGauge m_gauge;

    public SerializedBindablePropertyProvider(BaseGauge gauge) {
      m_gauge = gauge;
    }

    BindablePropertyDescriptor[] IBindablePropertyProvider.GetBindableProperties() {
      DelayedReferenceCollection delayedReferences = m_gauge.BeforeDataBinding;
      ArrayList properties = new ArrayList();
      // Wraps the stored references one for one, in collection order.
      for (int index = 0; index < delayedReferences.Count; index++) {
        BaseDelayedReference delayedReference = delayedReferences[index];
        properties.Add(new BindablePropertyDescriptor(delayedReference, m_gauge));
      }
      return (BindablePropertyDescriptor[])properties.ToArray(typeof(BindablePropertyDescriptor));
    }
  }

  internal class CompositeBindablePropertyProvider : IBindablePropertyProvider {
    private readonly BaseGauge m_gauge;
    private IBindablePropertyProvider m_runTimeProvider;
    private IBindablePropertyProvider m_serializedProvider;

    public CompositeBindablePropertyProvider(BaseGauge gauge) {
      m_gauge = gauge;
    }

    BindablePropertyDescriptor[] IBindablePropertyProvider.GetBindableProperties() {
      // Both child providers are created together on the first call, so checking one field covers
      // both; later calls reuse them.
      if (m_serializedProvider == null) {
        m_serializedProvider = new SerializedBindablePropertyProvider(m_gauge);
        m_runTimeProvider = new RunTimeBindablePropertyProvider(m_gauge);
      }
      ArrayList properties = new ArrayList();
      // Serialized entries come first, then run-time entries.
      properties.AddRange(m_serializedProvider.GetBindableProperties());
      properties.AddRange(m_runTimeProvider.GetBindableProperties());
      return (BindablePropertyDescriptor[])properties.ToArray(typeof(BindablePropertyDescriptor));
    }
  }
}
