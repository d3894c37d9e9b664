/*
 * Presents one element of a collection as a child property in a property grid. The descriptor
 * holds the element and its position, shows as "[index]", and returns the element itself as the
 * value whatever component is passed in. Changes to any property of the element are forwarded as
 * this descriptor's ValueChanged, so the grid can refresh the parent collection entry.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace SysaVo.WinForms.Internal
{
    public class ListItemPropertyDescriptor : PropertyDescriptor
    {
        private object item;
        private int index;
        /// <summary>
        /// Set once any property of the item changes and never cleared. ShouldSerializeValue
        /// reports it, so only a changed item asks to be serialized.
        /// </summary>
        private bool itemEverChanged = false;

        /// <summary>
        /// The base name comes from item.ToString(), so a null item throws here.
        /// </summary>
        public ListItemPropertyDescriptor(object item, int index)
            : base(item.ToString(), null)
        {
            this.index = index;
            this.item = item;

            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(this.item);
            foreach (PropertyDescriptor property in properties)
            {
                // register for the item's ValuedChanged event (so we can force collection refresh)
                property.AddValueChanged(this.item, item_ValueChanged);
            }
        }

        public override object GetValue(object component)
        {
            return item;
        }
        private void item_ValueChanged(object sender, EventArgs e)
        {
            OnValueChanged(item, EventArgs.Empty);
            itemEverChanged = true;
        }

        public override bool ShouldSerializeValue(object component)
        {
            return itemEverChanged;
        }

        public override string DisplayName
        {
            get
            {
                // For index 2 this gives "[2]", so grid rows are labelled by position rather than
                // by the item's own text.
                return string.Format(System.Globalization.CultureInfo.CurrentCulture, "[{0}]", index);
            }
        }

        public override Type PropertyType
        {
            get { return item.GetType(); }
        }

        public override void SetValue(object component, object value)
        {
            item = value;
        }

        public override bool CanResetValue(object component)
        {
            return false;
        }

        public override Type ComponentType
        {
            get { return item.GetType(); }
        }

        public override bool IsReadOnly
        {
            get { return false; }
        }

        public override TypeConverter Converter
        {
            get
            {
                return TypeDescriptor.GetConverter(this.PropertyType);
            }
        }

        public override void ResetValue(object component)
        {
            // no action
        }

        protected override void FillAttributes(System.Collections.IList attributeList)
        {
            base.FillAttributes(attributeList);

            // NotifyParentProperty(true) makes a change to this item also refresh the parent
            // property that owns the collection.
            attributeList.Add(new NotifyParentPropertyAttribute(true));
        }
    }
    
}
