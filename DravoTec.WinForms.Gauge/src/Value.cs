/*
 * Value is an abstract wrapper around two doubles, CurrentValue and NullValue. Its conversions,
 * its equality with doubles and other Values, its comparison and its formatting all read only
 * CurrentValue. Every write to either property goes through one PropertyManager, addressed by the
 * PropertyIndex constants. The container, Save and Load members all delegate to that manager.
 * Explicit interface members only forward to protected virtual methods that subclasses can
 * override.
 */
namespace DravoTec.WinForms.Gauge
{
	using System;
	using DravoTec.WinForms.Gauge.Designer;
	using SysaVo.WinForms.Internal;
	using System.ComponentModel;
	using System.Drawing.Design;
	using System.IO;

	[TypeConverter(typeof(ValueTypeConverter))]
	public abstract class Value : IDisposable, IComparable, IFormattable, IPersistable, IPropertyManagerContainer
	{
		/// <summary>
		/// The order here must match the PropertyIndex constants, because each name is looked up by
		/// index and also serves as the key in Save and Load.
		/// </summary>
		private static readonly string[] PropertyNames =
		{
			"CurrentValue",
			"NullValue"
		};

		private static class PropertyIndex
		{
			public const int CurrentValue = 0;
			public const int NullValue = 1;
		}

		private PropertyManager
			Properties = new PropertyManager(
				PropertyNames, new int[0]);

		private double
			m_currentValue;

		private double
			m_nullValue;

		[EldevexDocumentation(true)]
		[Browsable(false)]
		public double CurrentValue
		{
			get { return m_currentValue; }
			protected set
			{
				// The field takes whatever Properties.Set returns rather than the raw value, so it
				// stays in step with the manager's record of the property.
				m_currentValue = Properties.Set<double>(
					value, PropertyIndex.CurrentValue);
			}
		}

		public double NullValue
		{
			get { return m_nullValue; }
			set
			{
				m_nullValue = Properties.Set<double>(
					value, PropertyIndex.NullValue);
			}
		}

		public static explicit operator Value(double value)
		{
			return new NumericalValue(value, 0.0, false);
		}

		/// <summary>
		/// Only CurrentValue comes back, so NullValue does not survive a round trip through double.
		/// </summary>
		public static explicit operator double(Value value)
		{
			return value.CurrentValue;
		}

		public static bool operator ==(Value lhs, double rhs)
		{
			// Casting to object avoids calling this overloaded operator again. A null Value never
			// equals any double, and a NaN CurrentValue equals nothing, not even NaN.
			if ((object)lhs == null) {
				return false;
			}

			return lhs.CurrentValue == rhs;
		}

		public static bool operator !=(Value lhs, double rhs)
		{
			return !(lhs == rhs);
		}

		public static bool operator ==(Value lhs, Value rhs)
		{
			// Two null references are equal, and exactly one null reference is unequal. Otherwise
			// only CurrentValue is compared, and NullValue is ignored.
			if ((object)lhs == null && (object)rhs == null) {
				return true;
			}

			if ((object)lhs == null || (object)rhs == null) {
				return false;
			}

			return lhs.CurrentValue == rhs.CurrentValue;
		}

		public static bool operator !=(Value lhs, Value rhs)
		{
			return !(lhs == rhs);
		}

		public virtual void Dispose() { }

		public override bool Equals(object obj)
		{
			// A boxed double is compared by its number. Null or any other type yields false.
			if (obj is double) {
				return this == (double)obj;
			}

			return obj is Value && this == (Value)obj;
		}

		string IFormattable.ToString(string format, IFormatProvider formatProvider)
		{
			return CurrentValue.ToString(format, formatProvider);
		}

		int IComparable.CompareTo(object obj)
		{
			if (obj is Value) {
				// Two Values are ordered by CurrentValue. Anything else goes to
				// double.CompareTo(object), which puts any number after null and throws
				// ArgumentException for a non-double.
				return ((double)this).CompareTo(((Value)obj).CurrentValue);
			}

			return CurrentValue.CompareTo(obj);
		}

		#region IPropertyManagerContainer Members

		PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected virtual void ResolveNestedProperties(
			BinaryWriter savedPropertyManagers, int level, int index,
			bool reverseOperations, out bool isAnyPropertySet,
			out bool isAnyPropertyDirty)
		{
			// An override should call this base so that this manager's state is still written at
			// the given level and index.
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		void IPropertyManagerContainer.ResolveNestedProperties(
			BinaryWriter savedPropertyManagers, int level, int index,
			bool reverseOperations, out bool isAnyPropertySet,
			out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(
				savedPropertyManagers, level, index,
				reverseOperations, out isAnyPropertySet,
				out isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected virtual void RestorePropertyManagers(
			BinaryReader savedPropertyManagers, int level, int index,
			bool reverseOperations)
		{
			// This must receive the same level and index that were used when the state was saved.
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(
			BinaryReader savedPropertyManagers, int level, int index,
			bool reverseOperations)
		{
			RestorePropertyManagers(
				savedPropertyManagers, level, index, reverseOperations);
		}

		protected virtual void ResetDirty()
		{
			Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		protected virtual void MakeSetDirty()
		{
			Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}

		#endregion

		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}

		[CLSCompliant(false)]
		protected virtual void Save(IPersistWriter writer)
		{
			// The manager's own data is written before the values, and Load reads the manager
			// first, so the two orders match.
			Properties.Save(writer);

			PersistableStyle style = writer.Style;

			if (Properties.ShouldSerialize(writer, PropertyIndex.CurrentValue)) {
				writer.Write(PropertyNames[PropertyIndex.CurrentValue], m_currentValue);
			}

			if (Properties.ShouldSerialize(writer, PropertyIndex.NullValue)) {
				writer.Write(PropertyNames[PropertyIndex.NullValue], m_nullValue);
			}
		}

		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}

		[CLSCompliant(false)]
		protected virtual void Load(IPersistReader reader)
		{
			Properties.Load(reader);

			PersistableStyle style = reader.Style;

			// A reader whose style lacks the Dirty flag counts as clean.
			bool isStyleClean = ((style & PersistableStyle.Dirty) == 0);

			bool isSet = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.CurrentValue)) {
				double v = default(double);
				isSet = reader.Read(PropertyNames[PropertyIndex.CurrentValue], ref v);
				if (isSet) {
					m_currentValue = Properties.Set<double>(v, PropertyIndex.CurrentValue);
				}
			}

			// In a clean load, a property missing from the stream goes back to its default of 0.0
			// instead of keeping its old value. With Dirty set, the old value stays.
			if (isStyleClean && !isSet) {
				ResetCurrentValue();
			}

			// This flag is cleared so that the result of reading CurrentValue cannot suppress the
			// reset of NullValue.
			isSet = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.NullValue)) {
				double v = default(double);
				isSet = reader.Read(PropertyNames[PropertyIndex.NullValue], ref v);
				if (isSet) {
					m_nullValue = Properties.Set<double>(v, PropertyIndex.NullValue);
				}
			}

			if (isStyleClean && !isSet) {
				ResetNullValue();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeCurrentValue()
		{
			// ShouldSerializeX and ResetX follow the WinForms designer naming pattern. Here a
			// property is persisted only while the manager marks it as set.
			return Properties.IsSet(PropertyIndex.CurrentValue);
		}

		/// <summary>
		/// Resets the <see cref="Value.CurrentValue"/> property to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetCurrentValue()
		{
			// This resets the entry to 0.0 through the manager and stores the value the manager
			// returns.
			m_currentValue = Properties.Reset<double>(PropertyIndex.CurrentValue, default(double));
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeNullValue()
		{
			return Properties.IsSet(PropertyIndex.NullValue);
		}

		/// <summary>
		/// Resets the <see cref="Value.NullValue"/> property to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetNullValue()
		{
			m_nullValue = Properties.Reset<double>(PropertyIndex.NullValue, default(double));
		}
	}
}
