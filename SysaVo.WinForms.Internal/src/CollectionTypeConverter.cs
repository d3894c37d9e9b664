/*
 * Lets a property grid show a collection property as a one-line summary and expand it into one
 * child row per element, each row built by ListItemPropertyDescriptor. Both members cast the value
 * to ICollection, so a value that is not a collection throws there.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace SysaVo.WinForms.Internal
{
    public class CollectionTypeConverter : ExpandableObjectConverter
    {
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, System.Type destinationType)
        {
            if (destinationType == typeof(string))
            {
                if (value == null)
                {
                    return "[NULL]";
                }
                else
                {
                    int count = ((System.Collections.ICollection)value).Count;
                    // For a collection whose ToString gives "MyList" and that holds 3 elements,
                    // this yields "MyList (3 Items)". One element gives "1 Item" and zero gives
                    // "Empty".
                    return string.Format("{0} ({1})", value.ToString(), count == 1 ? "1 Item" : count == 0 ? "Empty" : count.ToString(System.Globalization.CultureInfo.CurrentCulture) + " Items");
                }
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, System.Attribute[] attributes)
        {
            List<PropertyDescriptor> properties = new List<PropertyDescriptor>();

            // add a property descriptor for each item in the list
            int index = 0;
            foreach (object item in (System.Collections.ICollection)value)
            {
                // index counts from 0 in enumeration order and becomes the row label, for example
                // "[0]".
                properties.Add(new ListItemPropertyDescriptor(item, index));
                index++;
            }
            return new PropertyDescriptorCollection(properties.ToArray());
        }

        public override bool GetPropertiesSupported(ITypeDescriptorContext context)
        {
            // Expansion is offered only when the context can read the property value and that
            // value is a non-empty collection. Any failure while reading or casting also gives
            // false, so no expander appears.
            if ((context == null) || (context.Instance == null) || (context.PropertyDescriptor == null))
            {
                return false;
            }

            try
            {
                object value = context.PropertyDescriptor.GetValue(context.Instance);
                if (value != null)
                {
                    System.Collections.ICollection collection = (System.Collections.ICollection)value;
                    return collection.Count != 0;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }
    }    
}
