using System;
using System.ComponentModel;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Internal
{
	/// <summary>
	/// This class permits to handle resolved references.
	/// </summary>
	internal class ResolvedReference
	{
    #region contructor

    /// <summary>
    /// Initializes a new instance.
    /// </summary>
    /// <param name="reference">The delayed reference to resolve.</param>
    /// <param name="gauge">The gauge containing the binding.</param>
    public ResolvedReference(BaseDelayedReference reference, BaseGauge gauge)
		{
			// Resolution throws here when the reference cannot be found, so a constructed instance
			// always holds a non-null element.
			m_reference = Resolve(reference, gauge);
			// The property is looked up by name on the runtime type of the resolved element, not
			// on the declared IElement type.
			m_property = TypeDescriptor.GetProperties(m_reference.GetType())[reference.GetPropertyName()];
            // Check if the property exists (it should exist because when writing the code it was found)
            if (m_property == null)
                throw new InvalidOperationException(String.Format("Binding property \"{0}\" was not found.", reference.GetPropertyName()));
		}

    #endregion

    #region internal properties

    public IElement Reference
		{
			get { return m_reference; }
		}

		public PropertyDescriptor Property
		{
			get { return m_property; }
		}

    #endregion

    #region public methods

    /// <summary>
    /// Determines whether the resolved reference is equivalent to another.
    /// </summary>
    /// <param name="reference">A resolved reference.</param>
    /// <returns>True if the resolved reference is equivalent to the resolved reference, false otherwise.</returns>
    /// <remarks>
    /// This method can be used to remove duplicated element in the binding configuration collection.
    /// For example if the goal is to bind an indicator with a slider, the following code will resolved
    /// duplicated reference:
    /// The property of the slider SliderBinding.Value
    /// - resolved reference: Slider -> Value
    /// - resolved reference: MainIndicator -> MainValue
    /// Because for the gauge there is only one main indicator an the main indicator value and the gauge MainValue
    /// are equivalent. Only one is needed. This method permits to determine if two resolved references are equivalent.
    /// </remarks>
    public bool IsEquivalent(ResolvedReference reference)
    {
      // Handle the trivial cases
      if (reference == null)
        return false;

      // The same instance is equivalent to itself, whatever its element or property.
      if (Object.ReferenceEquals(reference, this))
        return true;

      // Case if the properties and the references are the same
      if (Object.ReferenceEquals(Reference, reference.Reference) && Property.Name == reference.Property.Name)
        return true;

      // Case if the reference is through a gauge and the other one through the indicator
      if ((Object.ReferenceEquals(Reference.RelatedGauge, reference.Reference.RelatedGauge))
          && IsMainValueReference && reference.IsMainValueReference)
        return true;

      // In the other cases the resolved references are differents.
      return false;
    }

    /// <summary>
    /// Determines whether the resolved reference concerns the MainValue of a gauge.
    /// </summary>
    /// <remarks>
    /// The main value which helps to determine of the resolved reference concerns the gauge directly
    /// or the gauge indirectly. This property helps to determine if this case is present.
    /// </remarks>
    public bool IsMainValueReference
    {
      get
      {
        // On a gauge, both MainValue and Value count as the main value.
        if (Reference is BaseGauge)
          if (Property.Name == "MainValue" || Property.Name == "Value")
            return true;

        // On an indicator, only MainValue counts, and only when that indicator is the main one.
        if (Reference is Indicator && ((Indicator)Reference).Main)
          if (Property.Name == "MainValue")
            return true;

        return false;
      }
    }

    #endregion 

    #region static methods

    /// <summary>
    /// Try to resolve a delayed reference.
    /// </summary>
    /// <param name="delayedReference">The delayed reference to resolve.</param>
    /// <param name="gauge">The gauge.</param>
    /// <returns>True if the delayed reference could be resolved, false otherwise.</returns>
    public static bool TryToResolve(BaseDelayedReference delayedReference, BaseGauge gauge)
    {
      // Resolution failures, including thrown exceptions, become a false result here rather than
      // an exception.
      return Resolve(delayedReference, gauge, false) != null;
    }

    /// <summary>
    /// Resolves a delayed binding
    /// </summary>
    /// <param name="delayedReference">The binding to resolve.</param>
    /// <param name="gauge">The gauge.</param>
    /// <returns>The element that the delayed-reference represents.</returns>
    public static IElement Resolve(BaseDelayedReference delayedReference, BaseGauge gauge)
    {
      return Resolve(delayedReference, gauge, true);
    }

    /// <summary>
    /// Resolves a delayed binding.
    /// </summary>
    /// <param name="delayedReference">The binding to resolve.</param>
    /// <param name="gauge">The gauge.</param>
    /// <param name="throwException">If true an exception is thrown if the element cannot be found, if false null is returned.</param>
    /// <returns>The element which represents in the object model the delayed reference.</returns>
    private static IElement Resolve(BaseDelayedReference delayedReference, BaseGauge gauge, bool throwException)
    {
      IElement result = null;
      Exception exceptionOccured = null;

      try
      {
        // A GaugeIndex of -1 means the reference targets the given gauge itself rather than one of
        // its inner gauges.
        if (delayedReference.GaugeIndex != -1 && delayedReference.GaugeIndex <= gauge.InnerGauges.Count)
          gauge = gauge.InnerGauges[delayedReference.GaugeIndex].GetInnerGauge();

        // Any reference that is not a MainDelayedReference is cast to DirectDelayedReference;
        // another subtype fails the cast and is caught below.
        if (delayedReference is MainDelayedReference)
          result = ResolveMainDelayedReference((MainDelayedReference)delayedReference, gauge);

        else
          result = ResolveDirectDelayedReference((Internal.DirectDelayedReference)delayedReference, gauge);
      }
      catch (Exception exception)
      {
        // The caught exception is kept so it can become the inner exception when throwing.
        exceptionOccured = exception;
        result = null;
      }

      // A null result covers both a caught exception and an element that does not exist.
      if (result == null)
      {
        if(throwException)
          throw new InvalidOperationException(String.Format("Impossible to resolve the reference \"{0}\".", delayedReference), exceptionOccured);
      }

      return result;
    }

    /// <summary>
    /// Resolves a main delayed-reference
    /// </summary>
    /// <param name="delayedReference">The delayed-reference to resolve.</param>
    /// <param name="baseGauge">The gauge which contains the delayed-reference.</param>
    /// <returns>The element represented by the delayed-reference.</returns>
    /// <remarks>
    /// The main Element can be the main Scale or the main Indicator.
    /// </remarks>
    private static IElement ResolveMainDelayedReference(MainDelayedReference delayedReference, BaseGauge baseGauge)
    {
      IElement result = null;
      
      // Only Gauge instances expose scales, so any other BaseGauge resolves to null.
      Gauge gauge = baseGauge as Gauge;

      if (gauge != null)
      {
        switch (delayedReference.ReferenceType)
        {
          case DelayedReferenceType.Scale:
            // The first scale marked Main wins; if none is marked, the result stays null.
            foreach (Scale scale in gauge.GetScales())
              if (scale.Main)
              {
                result = scale;
                // This break only leaves the foreach; the one after the loop ends the case.
                break;
              }
            break;

          case DelayedReferenceType.Indicator:
            // A null from FindMainIndicator makes the whole resolution fail.
            result = gauge.FindMainIndicator();
            break;
        }
      }

      return result;
    }

    /// <summary>
    /// Resolves a direct delayed-reference.
    /// </summary>
    /// <param name="delayedReference">The direct delayed-reference to resolve.</param>
    /// <param name="baseGauge">The gauge which contains the delayed-reference.</param>
    /// <returns>The element represented by the delayed-reference.</returns>
    private static IElement ResolveDirectDelayedReference(DirectDelayedReference delayedReference, BaseGauge baseGauge)
    {
      IElement result = null;

      // Only gauges contain scales, except radial gauges which are not handled here.
      Gauge gauge = baseGauge as Gauge;
      // The scale stays null when ScaleIndex is out of range or the gauge is not a Gauge.
      Scale scale = null;

      // Retrieve the scale (if it exists)
      if (gauge != null
          && gauge.GetScales().Count > delayedReference.ScaleIndex
          && delayedReference.ScaleIndex >= 0)
        scale = gauge.GetScale(delayedReference.ScaleIndex);

      // Reference types not listed here, such as the main types, give null.
      switch (delayedReference.ReferenceType)
      {
        // A Gauge reference ignores the scale and index and resolves to the gauge itself.
        case DelayedReferenceType.Gauge:
          result = baseGauge;
          break;

        case DelayedReferenceType.Scale:
          if (scale != null)
            result = scale;
          break;

        case DelayedReferenceType.Indicator:
          // Index is checked against both bounds, so a negative or too large index gives null
          // instead of an exception.
          if(scale != null
              && scale.Indicators.Count > delayedReference.Index
              && delayedReference.Index >= 0)
            result = scale.Indicators[delayedReference.Index];
          break;


        case DelayedReferenceType.Strip:
          if (scale != null
              && scale.GetStripes().Count > delayedReference.Index
              && delayedReference.Index >= 0)
            result = scale.GetStrip(delayedReference.Index);
          break;

        case DelayedReferenceType.Section:
          if (scale != null
              && scale.Sections.Count > delayedReference.Index
              && delayedReference.Index >= 0)
            result = scale.Sections[delayedReference.Index];
          break;
      }

      return result;
    }

    /// <summary>
    /// Converts a value.
    /// </summary>
    /// <param name="value">The value.</param>
    /// <returns>The converted value.</returns>
    /// <remarks>
    /// This method tries to use the converter associated to the property. The first method is
    /// using the type information. The second method is using the string.
    /// </remarks>
    public object ConvertValue(object value)
    {
      // A null input stays null and is passed through to the property setter as is.
      if (value == null)
        return null;

      object result = null;

      // First try if the value already has the property type
      if (value.GetType() == Property.PropertyType)
        result = value;

      // First case, try to get value through the type
      if (Property.Converter != null && result == null && Property.Converter.CanConvertFrom(value.GetType()))
      {
        try
        {
          result = Property.Converter.ConvertFrom(value);
        }
        catch (Exception) 
        {
        }
      }

      // Second case, try to get it through the string
      if (Property.Converter != null && result == null && Property.Converter.CanConvertFrom(typeof(string)))
      {
        try
        {
          // The value is formatted with the current culture here, so the converter sees
          // culture-specific text.
          result = Property.Converter.ConvertFromString(String.Format("{0}", value));
        }
        catch (Exception)
        {
        }
      }

      return result;
    }

    /// <summary>
    /// Sets the value of the property of the resolved reference.
    /// </summary>
    /// <param name="value">The value to set.</param>
    public void SetValue(object value)
    {
      try
      {
        // A value that cannot be converted becomes null before being set.
        object convertedValue = ConvertValue(value);

        // Now set the value in the property
        Property.SetValue(m_reference, convertedValue);
      }
      catch (Exception)
      {
      }
    } 

    #endregion 

    #region fields

    private readonly PropertyDescriptor m_property;
    private readonly IElement m_reference;

    #endregion
	}
}
