/*
 * Supplies the drop-down choices for a label's orientation, leaving out the value named Tangent
 * when the label belongs to a LinearGauge or a subclass of it. Other gauges, and calls without a
 * context, get every enum value from EnumConverter.
 */
using System;
using System.Collections;
using DravoTec.WinForms.Gauge.Primitives;
using System.ComponentModel;

namespace DravoTec.WinForms.Gauge.Designer
{
	/// <summary>
	/// Summary description for LabelOrientationTypeConverter.
	/// </summary>
	internal class LabelOrientationTypeConverter : EnumConverter
	{
		public LabelOrientationTypeConverter() : base(typeof(LabelOrientation))
		{
		}

		public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
		{
			if ( context != null )
			{
				IElement instance = context.Instance as IElement;

				if ( ( instance != null ) && ( typeof(LinearGauge).IsAssignableFrom(instance.RelatedGauge.GetType()) ) )
				{
					ArrayList values = new ArrayList();

					string name;

					foreach ( LabelOrientation orientation in Enum.GetValues(typeof(LabelOrientation)) )
					{		
						name = Enum.GetName(typeof(LabelOrientation), orientation);

						// The name is compared case-insensitively, so only Tangent is skipped and
						// the other members keep the order Enum.GetValues gives them.
						if ( string.Compare(name, "Tangent", true ) != 0 )
							values.Add(orientation);
					}

					return new TypeConverter.StandardValuesCollection(values);
				}
			}

			return base.GetStandardValues (context);
		}
	}
}
