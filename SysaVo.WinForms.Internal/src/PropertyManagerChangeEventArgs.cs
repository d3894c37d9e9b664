using System;

namespace SysaVo.WinForms.Internal
{
	public abstract class PropertyManagerChangeEventArgs : EventArgs
	{
		public PropertyManagerChangeEventArgs(int propertyIndex, string propertyName)
		{
			PropertyIndex = propertyIndex;
			PropertyName = propertyName;
		}

		/// <summary>
		/// Get the name of the property that changed.
		/// </summary>
		public string PropertyName { get; private set; }

		/// <summary>
		/// Gets the index of the property that changed.
		/// </summary>
		public int PropertyIndex { get; private set; }

		/// <summary>
		/// Gets the value of the property that changed.
		/// </summary>
		public abstract Object Value { get; }
	}

	/// <summary>
	/// Value boxes NewValue for handlers that do not know T. Subscribers to PropertyChanging
	/// receive this generic form from Set and Reset, and Reset passes its default value as
	/// NewValue.
	/// </summary>
	public class PropertyManagerChangeEventArgs<T> : PropertyManagerChangeEventArgs
	{
		public PropertyManagerChangeEventArgs(int propertyIndex, string propertyName, T newValue)
			: base(propertyIndex, propertyName)
		{
			NewValue = newValue;
		}

		/// <summary>
		/// Gets the new value of the property that changed.
		/// </summary>
		public T NewValue { get; private set; }

		public override Object Value
		{
			get { return NewValue; }
		}
	}
}
