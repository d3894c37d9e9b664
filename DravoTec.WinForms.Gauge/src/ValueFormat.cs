/*
 * Holds the number-format settings (format type, decimals, culture, custom pattern) for a parent
 * and turns doubles into display strings. Each property falls back to the parent's linked format
 * until it is set locally, and Properties records which ones are set. FormatValue resolves those
 * settings, builds a .NET format string through GetCustomFormat, formats with the resolved culture
 * and, in auto mode, trims trailing zeros. Setters and Reset methods update both the field and
 * Properties, then invalidate the related gauge. Save and Load persist only what Properties says
 * should be serialized, and the manager state must be handled before the values.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Primitives;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Every property pairs a backing field with a set flag in Properties. The getter returns the
	/// field when no link exists or the flag is set, and otherwise returns the linked format's
	/// value.
	/// </summary>
	[TypeConverter(typeof (ValueFormatTypeConverter))]
	public sealed class ValueFormat : IPersistable, IGaugeServiceProviderContainer, IPropertyManagerContainer
	{
		private static readonly string c_defaultFormatCustom = string.Empty;

		private const ValueFormatType c_defaultFormat = ValueFormatType.Numeric;
		/// <summary>
		/// -1 selects auto decimals. Any negative value behaves the same: GetCustomFormat asks for
		/// 50 places and FormatValue trims the zeros.
		/// </summary>
		private const int c_defaultDecimals = -1;

		/// <summary>
		/// Positions here match the PropertyIndex constants below, which address each property's
		/// flags in the manager.
		/// </summary>
		private static readonly string[] PropertyNames = new string[]
		{
			"FormatCustom",
			"FormatType",
			"Decimals",
			"Culture"
		};

		/// <summary>
		/// Tracks the set and dirty state of each property. IsSet decides linking, and
		/// ShouldSerialize decides persistence.
		/// </summary>
		private readonly PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

		private static class PropertyIndex
		{
			public const int FormatCustom = 0;
			public const int FormatType = 1;
			public const int Decimals = 2;
			public const int Culture = 3;
		}

		private ValueFormatType m_formatType;
		private int m_decimals;
		private CultureInfo m_culture;
		private string m_formatCustom;
		/// <summary>
		/// Supplies the linked format, the gauge to invalidate and the fallback culture. Members
		/// dereference it without a null check.
		/// </summary>
		private readonly IHasFormat m_parent;

		/// <summary>
		/// The defaults go straight into the fields without touching Properties, so nothing counts
		/// as set and a linked format still takes over.
		/// </summary>
		internal ValueFormat(IHasFormat parent)
		{
			m_parent = parent;
			m_decimals = c_defaultDecimals;
			m_formatCustom = c_defaultFormatCustom;
			m_formatType = c_defaultFormat;
		}

		/// <summary>
		/// Services come from the parent's gauge, so this fails while RelatedGauge is null.
		/// </summary>
		object IGaugeServiceProviderContainer.GetProvider()
		{
			return ((IGaugeServiceProviderContainer) m_parent.RelatedGauge).GetProvider();
		}

		/// <summary>
		/// This is the parent's linked format, if any. Each property falls back to it while it has
		/// not been set locally.
		/// </summary>
		private ValueFormat FormatLink
		{
			get { return m_parent.FormatLink == null ? null : m_parent.FormatLink.Format; }
		}

		/// <summary>
		/// Reads through the getters, so linked and inherited values appear, not just the local
		/// fields.
		/// </summary>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			sb.Append(FormatType.ToString());
			sb.Append(", ");
			sb.Append(Culture.DisplayName);
			return sb.ToString();
		}

		/// <summary>
		/// Does nothing while the format is not attached to a gauge.
		/// </summary>
		private void InvalidateGauge()
		{
			if (m_parent.RelatedGauge != null)
				m_parent.RelatedGauge.InvalidateTree();
		}

		/// <summary>
		/// Used by the Reset methods. It does the same as InvalidateGauge.
		/// </summary>
		private void Repaint()
		{
			InvalidateGauge();
		}

		/// <summary>
		/// The designer editor is loaded by its assembly-qualified name at design time.
		/// </summary>
		[Editor("DravoTec.Designer.Gauge.ValueFormatEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof (UITypeEditor))]
		[EldevexDescription("ValueFormat.FormatCustom")]
		[NotifyParentProperty(true)]
		public string FormatCustom
		{
			get
			{
				// A local value wins only once it has been explicitly set through Properties.
				// Until then the linked format supplies it.
				return !IsLinkedFormatCustom() ? m_formatCustom : FormatLink.FormatCustom;
			}

			set
			{
				// Null is rejected here, although ResetFormatCustom stores null.
				if (value == null)
					throw new ArgumentNullException();
				// Properties.Set marks the property as set and returns the value, so from here on
				// the getter ignores the link.
				m_formatCustom = Properties.Set(value, PropertyIndex.FormatCustom);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// True only while a link exists and no local value has been set.
		/// </summary>
		[HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
		public bool IsLinkedFormatCustom()
		{
			return FormatLink != null && !Properties.IsSet(PropertyIndex.FormatCustom);
		}

		[TypeConverter(typeof (AutoValueFormatTypeConverter))]
		[EldevexDescription("ValueFormat.Format")]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		public ValueFormatType FormatType
		{
			get
			{
				return !IsLinkedFormatType() ? m_formatType : FormatLink.FormatType;
			}

			set
			{
				AutoEnum.ValidateValueFormatType(value);
				m_formatType = Properties.Set(value, PropertyIndex.FormatType);
				InvalidateGauge();
			}
		}

		[HiddenAPI, EditorBrowsable(EditorBrowsableState.Never)]
		public bool IsLinkedFormatType()
		{
			return FormatLink != null && !Properties.IsSet(PropertyIndex.FormatType);
		}

		/// <summary>
		/// There is no range check. A negative value means auto, 0 gives no fractional digits, and
		/// larger counts go straight into the format string.
		/// </summary>
		[DefaultValue(c_defaultDecimals)]
		[TypeConverter(typeof (AutoIntTypeConverter))]
		[AutoTypeConverterOption(AutoTypeConverterOption.HasNoAutoCalculatedValue)]
		[EldevexDescription("ValueFormat.Decimals")]
		[NotifyParentProperty(true)]
		public int Decimals
		{
			get
			{
				return !IsLinkedDecimals() ? m_decimals : FormatLink.Decimals;
			}

			set
			{
				m_decimals = Properties.Set(value, PropertyIndex.Decimals);
				InvalidateGauge();
			}
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool IsLinkedDecimals()
		{
			return FormatLink != null && !Properties.IsSet(PropertyIndex.Decimals);
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool IsAutoDecimals()
		{
			// Negative Decimals means "auto": trailing zeros are stripped after formatting.
			return !IsLinkedDecimals() && Decimals < 0;
		}

		[TypeConverter(typeof (AutoCultureInfoConverter))]
		[Browsable(false), NotifyParentProperty(true)]
		public CultureInfo Culture
		{
			// The order is: linked format, then the local culture, then the gauge culture, then
			// the thread's current culture.
			get
			{
				if (IsLinkedCulture())
					return FormatLink.Culture;
				if (m_culture != null)
					return m_culture;
				if (m_parent.RelatedGauge != null)
					return m_parent.RelatedGauge.Culture;
				return CultureInfo.CurrentCulture;
			}

			set
			{
				// Null passes validation and still marks the culture as set. The link is then
				// bypassed, m_culture stays null and the getter falls through to the gauge or
				// thread culture.
				GaugeUtils.ValidateInputCulture(value);
				m_culture = Properties.Set(value, PropertyIndex.Culture);
				InvalidateGauge();
			}
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool IsLinkedCulture()
		{
			return FormatLink != null && !Properties.IsSet(PropertyIndex.Culture);
		}

		/// <summary>
		/// With Numeric, Decimals -1 and the invariant culture, 3.5 is formatted with "f50" as
		/// "3.5000…0", no suffix is found, and trimming leaves "3.5". The value 2.0 ends as "2"
		/// because the separator is dropped too.
		/// </summary>
		public string FormatValue(double value)
		{
			// 1. execute the standard format function
			CultureInfo ic = Culture;
			// In auto mode GetCustomFormat asks for 50 decimals, and the zeros are trimmed below.
			string formatString = "{0:" + GetCustomFormat() + "}";
			// The culture resolved above decides the separators and currency symbol in the result.
			string ret = string.Format(ic, formatString, value);

			// strip the decimals if Auto is on
			if ((Decimals < 0) && (FormatType != ValueFormatType.Custom))
			{
				// 2. extract the generic tail
				string numberDecSeparator = Culture.NumberFormat.NumberDecimalSeparator;
				// Only the first character of the separator is used for the split. The full string
				// is used for trimming.
				char chDecSeparator = numberDecSeparator[0];

				// This defaults to the whole string, so the tail stays empty when nothing follows
				// the decimals.
				int formatEnd = ret.Length;
				int dummy;
				bool foundDecSeparator = false;
				string tail = string.Empty;
				// This splits off any non-digit suffix after the decimals, such as a currency
				// symbol, "E+005" or a trailing '%', so only the digits are trimmed.
				if (FormatType != ValueFormatType.Custom)
				{
					// Any character that int.TryParse rejects counts as a non-digit, including
					// signs, group separators and a leading currency symbol. Only one found after
					// the decimal separator ends the digits. For "1.25000E+005" the split is at
					// 'E', which leaves the tail "E+005".
					for (int n = 0; n < ret.Length; n++)
					{
						char ch = ret[n];
						if (!int.TryParse(ch.ToString(), out dummy)) // found not digit
						{
							if (ch == chDecSeparator)
								foundDecSeparator = true;
							else
							{
								if (foundDecSeparator)
								{
									formatEnd = n;
									break;
								}
							}
						}
					}

					tail = ret.Substring(formatEnd);
					ret = ret.Substring(0, formatEnd);
				}

				// 3. strip the insignificant digits beginning from the end of ret
				int decSeparatorPos = ret.IndexOf(numberDecSeparator);
				if (decSeparatorPos >= 0)
				{
					int nZerosToStrip = 0;
					// This counts zeros back to the separator. For "1.2500 kr", ret is "1.2500",
					// giving "1.25" plus tail " kr".
					for (int n = ret.Length - 1; n >= decSeparatorPos + numberDecSeparator.Length; n--)
					{
						if (ret[n] != '0')
							break;
						nZerosToStrip++;
					}

					int newStringLength = ret.Length - nZerosToStrip;
					// strip the separator as well in case there are no more decimals left
					if (newStringLength == decSeparatorPos + numberDecSeparator.Length)
						newStringLength -= numberDecSeparator.Length;
					// The tail that was split off earlier is appended back after the trimmed
					// digits.
					ret = ret.Substring(0, newStringLength) + tail;
				}
			}

			return ret;
		}

		/// <summary>
		/// Maps FormatType to a .NET numeric format. With Decimals 2 it gives "E2", "c2", "0.00%"
		/// or "f2". Custom returns FormatCustom verbatim and ignores Decimals.
		/// </summary>
		private string GetCustomFormat()
		{
			// Auto uses 50 places so the double shows every significant digit before the trimming.
			float decim = Decimals < 0 ? 50 : Decimals;

			StringBuilder value = new StringBuilder();
			switch (FormatType)
			{
				case ValueFormatType.Scientific:
					value.Append("E");
					if (decim >= 0)
						value.Append(decim);
					break;
				case ValueFormatType.Currency:
					value.Append("c");
					if (decim >= 0)
						value.Append(decim);
					break;
				case ValueFormatType.Percentage:
					// A custom "0.00%" pattern is used because it multiplies by 100. Two decimals
					// gives "0.00%".
					value.Append("0");
					if (decim >= 0)
					{
						// Zero decimals gives "0%" with no separator.
						if (decim != 0)
							value.Append(".");
						for (int i = 0; i < decim; i++)
							value.Append("0");
					}
					value.Append("%");
					break;
				case ValueFormatType.Numeric:
					value.Append("f");
					if (decim >= 0)
						value.Append(decim);
					break;
				case ValueFormatType.Custom:
					value.Append(FormatCustom);
					break;
				// Reached only for values outside the enum.
				default:
					throw new InvalidOperationException();
			}

			return value.ToString();
		}

		/// <summary>
		/// Reports no child containers. All of this object's state lives in its own Properties.
		/// </summary>
		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		/// <summary>
		/// Saves this manager's state at the given level and index and reports whether any property
		/// is set or dirty. reverseOperations has no effect here.
		/// </summary>
		private void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		/// <summary>
		/// Reads back the state that ResolveNestedProperties wrote, using the same level and index.
		/// </summary>
		private void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		private void ResetDirty()
		{
			Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		private void MakeSetDirty()
		{
			Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}

		void IPersistable.Save(IPersistWriter writer)
		{
			Save(writer);
		}

		/// <summary>
		/// Properties.Save comes first, so Load can restore the set flags before it reads the
		/// values. The local field is written, never an inherited value.
		/// </summary>
		private void Save(IPersistWriter writer)
		{
			Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.FormatCustom))
				writer.Write("FormatCustom", m_formatCustom);
			if (Properties.ShouldSerialize(writer, PropertyIndex.FormatType))
				writer.WriteEnum("FormatType", (ulong) m_formatType, typeof (ValueFormatType));
			if (Properties.ShouldSerialize(writer, PropertyIndex.Decimals))
				writer.Write("Decimals", m_decimals);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Culture))
				writer.Write("Culture", m_culture);
		}

		void IPersistable.Load(IPersistReader reader)
		{
			Load(reader);
		}

		private void Load(IPersistReader reader)
		{
			// This must run before ShouldSerialize, which depends on the set flags it loads.
			Properties.Load(reader);

			// With full-style loading, each property that is absent from the stream is reset to
			// its default. Otherwise the current value is kept.
			bool irStyleIsAll = (reader.Style & PersistableStyle.Sizeable) == 0;

			// wasRead is cleared before each property, so a skipped property counts as absent.
			bool wasRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.FormatCustom))
			{
				string value = null;
				// A value that is read is marked as set again, so it overrides the link after
				// loading.
				wasRead = reader.Read("FormatCustom", ref value);
				if (wasRead)
					m_formatCustom = Properties.Set(value, PropertyIndex.FormatCustom);
			}
			// For example, a full-style stream with no FormatCustom entry resets FormatCustom to
			// null and repaints.
			if (irStyleIsAll && !wasRead)
				ResetFormatCustom();

			wasRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.FormatType))
			{
				// ReadEnum reports success through wasRead. The cast value is stored only then.
				ValueFormatType value = (ValueFormatType) reader.ReadEnum("FormatType", typeof (ValueFormatType), out wasRead);
				if (wasRead)
					m_formatType = Properties.Set(value, PropertyIndex.FormatType);
			}
			if (irStyleIsAll && !wasRead)
				ResetFormatType();

			wasRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Decimals))
			{
				int value = 0;
				wasRead = reader.Read("Decimals", ref value);
				if (wasRead)
					m_decimals = Properties.Set(value, PropertyIndex.Decimals);
			}
			if (irStyleIsAll && !wasRead)
				ResetDecimals();

			wasRead = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Culture))
			{
				CultureInfo value = null;
				wasRead = reader.Read("Culture", ref value);
				if (wasRead)
					m_culture = Properties.Set(value, PropertyIndex.Culture);
			}
			if (irStyleIsAll && !wasRead)
				ResetCulture();
		}

		/// <summary>
		/// WinForms designer serialization finds these ShouldSerialize and Reset pairs by property
		/// name, so they must keep these names.
		/// </summary>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeFormatCustom()
		{
			return Properties.IsSet(PropertyIndex.FormatCustom);
		}

		/// <summary>
		/// Stores null instead of the empty default. While unlinked, FormatCustom then returns
		/// null.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFormatCustom()
		{
			m_formatCustom = Properties.Reset<string>(PropertyIndex.FormatCustom, null);
			Repaint();
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeFormatType()
		{
			return Properties.IsSet(PropertyIndex.FormatType);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetFormatType()
		{
			// Goes back to Numeric, the same default the constructor uses.
			m_formatType = Properties.Reset(PropertyIndex.FormatType, c_defaultFormat);
			Repaint();
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeDecimals()
		{
			return Properties.IsSet(PropertyIndex.Decimals);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetDecimals()
		{
			// Goes back to -1, which is auto decimals.
			m_decimals = Properties.Reset(PropertyIndex.Decimals, c_defaultDecimals);
			Repaint();
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeCulture()
		{
			return Properties.IsSet(PropertyIndex.Culture);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetCulture()
		{
			// A null culture makes the getter fall through to the gauge culture or the thread
			// culture.
			m_culture = Properties.Reset<CultureInfo>(PropertyIndex.Culture, null);
			Repaint();
		}
	}
}
