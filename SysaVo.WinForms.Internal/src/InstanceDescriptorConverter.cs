using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.Design.Serialization;
using System.Runtime.InteropServices;

namespace SysaVo.WinForms.Internal
{

	/// <summary>
	/// The purpose of this converter is to provide expandable-style arguments to reconstruct an instance of the target class by code
	/// </summary>
	[ComVisible(false)]
	public class InstanceDescriptorConverter : ExpandableObjectConverter {
		/// <summary>
		/// Advertising InstanceDescriptor lets the designer serializer emit code that rebuilds the
		/// object.
		/// </summary>
		public override bool CanConvertTo(ITypeDescriptorContext context, System.Type destinationType) {
			if (destinationType == typeof(InstanceDescriptor)) {
				return true;
			}
			return base.CanConvertTo(context, destinationType);
		}


		/// <summary>
		/// The only type the object can be converted to
		/// </summary>
		/// <returns>An InstanceDescriptor object (to be used to reconstruct the target object)</returns>
		public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, System.Type destinationType) {
			if (destinationType == typeof(InstanceDescriptor)) {
				// get the constructor for the target class
				ConstructorInfo constructor = value.GetType().GetConstructor(System.Type.EmptyTypes);
				// isComplete is false, so the serializer goes on to write the object's properties
				// after the constructor call.
				return new InstanceDescriptor(constructor, null, false);
			}
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}
}
