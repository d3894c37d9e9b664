using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Text;

using DravoTec.WinForms.Gauge.CalculatedValues;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;

using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
	/// Represents the gauge used as a numeric display with limited character set.
    /// </summary>
    [ToolboxItem(typeof(GaugeWinToolboxItem))]
	[LicenseProvider(typeof(RegistryLicenseProvider))]
	[DefaultProperty("Value"), DefaultEvent("ValueChanged"), TypeConverter(typeof(Designer.DigitalPanelTypeConverter))]
	[Designer.GaugeToolboxBitmap(typeof(DigitalPanel))]
	public class DigitalPanel : BaseGauge, IPropertyManagerContainer, IIndicator, IDigitalContainer
	{
        #region properties management

        /// <summary>
        /// Only the appearance is a nested property manager; any new nested manager must be added
        /// here to take part in save, restore and dirty tracking.
        /// </summary>
        PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
			PropertyManager.ContainerCollection pManagers = new PropertyManager.ContainerCollection(1);
			pManagers.Add(m_appearance, PropertyIndex.Appearance);
            return pManagers;
        }

        /// <summary>
        /// Get/Set nested properties values and their states (set/default) from the explicit location.
        /// DEVELOPEMENT: If nested property is of PropertyManagerContainer derived type, then it must be included in this function.
        /// </summary>
        /// <param name="savedPropertyManagers">The span of memory that contains saved values of property managers</param>
        /// <param name="level">The level of recursions to be resolved</param>
        /// <param name="index">The index of property to operate with</param>
        /// <param name="reverseOperations">Roll-back the changes</param>
        /// <param name="isAnyPropertySet">Returns true if any of the nested property managers has state set to Set</param>
        /// <param name="isAnyPropertyDirty">Returns true if any of nested property managers is dirty and must be updated</param>
        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations,
									 out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
            // This container's state is written before the base class and the nested appearance,
            // each one level deeper; RestorePropertyManagers reads in the same order, so both must
            // change together.
            Properties.SaveState(savedPropertyManagers, level, index);

            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

            GetPropertyManagerContainers().ResolveNestedProperties(ref this.Properties, savedPropertyManagers, level + 1, DigitalPanel.PropertyIndex.Appearance,
                reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
        }
        /// <param name="savedPropertyManagers">The span of memory that contains saved values of property managers</param>
        /// <param name="level">The level of recursions to be resolved</param>
        /// <param name="index">The index of property to operate with</param>
        /// <param name="reverseOperations">Roll-back the changes</param>
        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Restores mirror ResolveNestedProperties: own state first, then base, then the
			// appearance at Appearance index.
			Properties.RestoreFromState(savedPropertyManagers, level, index);

            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);

            GetPropertyManagerContainers().RestorePropertyManagers(ref this.Properties, savedPropertyManagers, level + 1, DigitalPanel.PropertyIndex.Appearance,
                                                                     reverseOperations);
        }

        protected override void ResetDirty()
		{
			base.ResetDirty();

            // DEVELOPEMENT: If nested property is of PropertyManagerContainer derived type, then it must be included in this function.
            this.GetPropertyManagerContainers().ResetDirty(ref Properties);
        }
        protected override void MakeSetDirty()
        {
			base.MakeSetDirty();

            // DEVELOPEMENT: If nested property is of PropertyManagerContainer derived type, then it must be included in this function.
            this.GetPropertyManagerContainers().MakeSetDirty(ref Properties);
        }

        const double c_defaultValue = 100d;
        const string c_defaultValueFormat = "";
		internal class PropertyIndex
		{
			public const int NullValue = 0, Appearance = 1, ValueFormat = 2, ValuePadding = 3, DataField = 4, Value = 5;
		}
		/// <summary>
		/// Names are in the same order as the PropertyIndex constants, since each index picks its
		/// name from this array.
		/// </summary>
		static readonly string[] PropertyNames = new string[] { nameof(NullValue), nameof(Appearance), nameof(ValueFormat), nameof(ValuePadding), nameof(DataField), nameof(Value) };
		/// <summary>
		/// The second array lists Appearance and Value, the indices that get distinct handling in
		/// the property manager; keep it in step with PropertyIndex and PropertyNames.
		/// </summary>
		internal PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { PropertyIndex.Appearance, PropertyIndex.Value, });

        protected override void OnReset()
		{
			base.OnReset();
			// A reset builds a new appearance and hooks it into the border and a fresh indicator
			// layer, in the same steps as the constructor.
			m_appearance = new DigitalAppearance(this); GetBorder().InsideItemsNode.Items.Add(m_appearance.RootNode); DefineAppearenceLayer(m_appearance);
			m_value = c_defaultValue;
		}
		
		private void DefineAppearenceLayer(DigitalAppearance appeareance)
		{
			m_digitalAppearanceLayer = new GraphicalLayerRootNode(GaugeLayerType.Indicator);
			m_digitalAppearanceLayer.Add(appeareance.RootNode);
			Layers.Add(m_digitalAppearanceLayer, appeareance);
		}

		event EventHandler m_valueChanged;

		/// <summary>
		/// Desing-time constructor.
		/// </summary>
		public DigitalPanel()
		{
			m_value = c_defaultValue;
			m_valuePadding = c_defaultValuePadding;
			m_appearance = new DigitalAppearance(this);
			GetBorder().InsideItemsNode.Items.Add(m_appearance.RootNode);
			DefineAppearenceLayer(m_appearance);
		}

        protected override void PartialDispose()
		{
			// The value may own resources, such as a calculated value, so it is disposed with the
			// control.
			if (m_value is IDisposable) ((IDisposable)m_value).Dispose();
			base.PartialDispose();
		}
		
		protected override Size DefaultSizeInPixels { get { return new Size(200, 50); } }

        /// <summary>
        /// Gets the border.
        /// </summary>
        /// <value>The border.</value>
		[EldevexCategory(Designer.EldevexCategoryType.Appearance)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public LinearBorder Border { get { return (LinearBorder)GetBorder(); } }
        /// <summary>
        /// Returns true if the value should be persisted at design time.
        /// </summary>
        /// <returns>Returns true if the value should be persisted.</returns>
		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool ShouldSerializeValue() { return BindingManager.HasDataBinding(this, nameof(this.Value)) ? true : (Value is double && (double)Value == c_defaultValue) ? false : true; }
        /// <summary>
        /// Resets the property.
        /// </summary>
		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
        public void ResetValue()
        {
            // The binding is removed first so the default assigned next is not overwritten by the
            // data source.
            BindingManager.RemoveDataBinding(this, nameof(this.Value));
            Value = c_defaultValue;
        }
        /// <summary>
        /// Gets the appearance.
        /// </summary>
		[System.ComponentModel.NotifyParentProperty(true)]
        [EldevexCategory(Designer.EldevexCategoryType.Behavior)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public DigitalAppearance Appearance {get { return m_appearance; } }
        /// <summary>
        /// Gets/Sets the NULL string for the gauge.
        /// </summary>
        /// <value>The NULL string for the gauge.</value>
        public string NullValue
        {
            // Null and empty are both stored as string.Empty, and the getter repairs a null left
            // by ResetNullValue, so callers never receive null.
            set { m_nullValue = Properties.Set<string>(string.IsNullOrEmpty(value) ? string.Empty : value, PropertyIndex.NullValue); }
            get { if (string.IsNullOrEmpty(m_nullValue)) m_nullValue = string.Empty; return m_nullValue; }
        }
		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeNullValue() { return Properties.IsSet(PropertyIndex.NullValue); }
        [EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetNullValue() { m_nullValue = Properties.Reset<string>(PropertyIndex.NullValue, null); }

		/// <summary>
		/// When the displayed value changes, this event is raised. Related to <see cref="Value"/>.
		/// </summary>
		public event EventHandler ValueChanged
		{
			add { m_valueChanged += value; }
			remove { m_valueChanged -= value; }
		}
        /// <summary>
        /// Gets or sets the value of the display.
        /// </summary>
        /// <value>The value of the display.</value>
        [RefreshProperties(RefreshProperties.All)]
        [EldevexCategory(Designer.EldevexCategoryType.Data), EldevexDescription("DigitalPanel.Value")]
		[Bindable(true), Editor("DravoTec.Designer.Gauge.DataBoundValueEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[TypeConverter(typeof(Designer.BindableObjectTypeConverter))]
		[NotifyParentProperty(true)]
		public object Value
		{
			set
			{
				object val = value;
				// A null value is replaced by the NullValue text, so m_value always holds an
				// object and later GetType calls on it do not see null.
				if (val == null) val = NullValue;
				// In design mode, switching to a value of another type clears ValueFormat, since a
				// pattern for one type, such as a numeric one, may not suit the new type. This
				// comparison relies on m_value never being null.
				if (IsDesignMode && val.GetType() != m_value.GetType()) ValueFormat = string.Empty;
				// The previous calculated value is disposed before it is replaced, so it stops
				// driving this display once detached.
				if (m_value is CalculatedValue) ((CalculatedValue)m_value).Dispose();
				m_value = val;
				// The check uses the incoming value, not val; a null value was swapped for a
				// string and is never attached.
				if (value is CalculatedValue) GaugeUtils.AttachCalculatedValue(this, (CalculatedValue)val);
				// ValueChanged is raised on every assignment, even when the new value equals the
				// old one.
				if (m_valueChanged != null) m_valueChanged(this, EventArgs.Empty);
				InvalidateTree();
			}

			get { return m_value; }
		}
        /// <summary>
        /// Gets the character set supported by the appearance.
        /// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public CharacterSets SupportedCharacterSet { get { return ((IDigitalContainer)Appearance).SupportedCharacterSet; } }
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DigitalMappingType DigitalMapping { get { return Appearance.GetLibraryItem().Mapping; } }
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int DigitalMappingDefinitionLength { get { return Customization.ResourceLibrary.Current.GetDigitalMapping(DigitalMapping).DefinitionLength; } }
        
		/// <summary>
		/// Gets/sets the internal format used to format the <see cref="Value"/>. If it cannot be formatted as indicated, it does so in Standard (G) format.
		/// </summary>
        [DefaultValue(c_defaultValueFormat), EldevexCategory(EldevexCategoryType.Behavior), EldevexDescription("DigitalPanel.ValueFormat")]
		[Editor("DravoTec.Designer.Gauge.ValueFormatEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[NotifyParentProperty(true)]
		public string ValueFormat
		{
			set
			{
				// Null is rejected because FormatValue embeds this text into a composite format;
				// use the empty string for no pattern.
				if (value == null) throw new ArgumentNullException();
				m_valueFormat = Properties.Set<string>(value, PropertyIndex.ValueFormat);
				InvalidateTree();
			}

			get { if (m_valueFormat == null) return c_defaultValueFormat; return m_valueFormat; }
		}
		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeValueFormat() { return Properties.IsSet(PropertyIndex.ValueFormat); }
        [EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetValueFormat() { m_valueFormat = Properties.Reset<string>(PropertyIndex.ValueFormat, c_defaultValueFormat); }

		int m_valuePadding;
		const int c_defaultValuePadding = 0;
		/// <summary>
		/// Gets/sets the approximate number of digets in the representation of <see cref="Value"/>.
		/// </summary>
        [DefaultValue(c_defaultValuePadding), EldevexCategory(EldevexCategoryType.Behavior), EldevexDescription("DigitalPanel.ValuePadding")]
        [NotifyParentProperty(true)]
        public int ValuePadding
		{
			set
			{
				m_valuePadding = Properties.Set<int>(value, PropertyIndex.ValuePadding);
				InvalidateTree();
			}

			get { return m_valuePadding; }
		}
		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeValuePadding() { return Properties.IsSet(PropertyIndex.ValuePadding); }
        [EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetValuePadding() { m_valuePadding = Properties.Reset<int>(PropertyIndex.ValuePadding, c_defaultValuePadding); }

		object IIndicator.DisplayedValue { get { return Value; } }

		string IIndicator.FormatValue(object value) { return FormatValue(value, 0); }

		event EventHandler IIndicator.UnderlyingValueChanged { add { m_valueChanged += value; } remove { m_valueChanged -= value; } }

		double IIndicator.NumericalValue
		{
			set
			{
				this.Value = value;
			}

			get
			{
				object value = this.Value;
				// DateTime values map to OLE Automation dates so they can drive numeric
				// indicators; any other type is parsed from its ToString text with the invariant
				// culture.
				if (value is double) return (double)value;
				if (value is DateTime) return ((DateTime)value).ToOADate();
				System.ComponentModel.DoubleConverter converter = new System.ComponentModel.DoubleConverter();
				try
				{
					return (double)converter.ConvertFromInvariantString(value.ToString());
				}
				catch (Exception ex)
				{
					// Conversion failures surface as FormatException wrapping the original error,
					// whatever the converter threw.
					throw new FormatException(string.Format("Error when converting \"{0}\" to \"{1}\"", value, typeof(double)), ex);
				}
			}
		}
		
		private void SaveValue(SysaVo.WinForms.Internal.IPersistWriter writer)
		{
			writer.OpenElement("Value");
			// The full type name is written next to the value so LoadValue can read it back as
			// that type.
			writer.Write("ValueType", m_value.GetType().FullName);
			writer.WriteGeneric("Value", m_value, m_value.GetType());
			writer.CloseElement();
		}
		
		private void LoadValue(SysaVo.WinForms.Internal.IPersistReader reader)
		{
			reader.OpenElement("Value");
			string typeName = string.Empty;
			reader.Read("ValueType", ref typeName);
			// Type.GetType resolves this name only for types it can locate by that name.
			Type type = Type.GetType(typeName);
			object value = null;
			bool b = false;
			value = reader.ReadGeneric("Value", type, value, out b);
            // The value is stored only when it was actually read, leaving the current value in
            // place otherwise.
            if (b) { m_value = Properties.Set<object>(value, PropertyIndex.Value); }
			reader.CloseElement();
		}
		
		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
            base.Save(writer);

            // DEVELOPEMENT: Save the properties managed by PropertyManager class
            Properties.Save(writer);

        PersistableStyle style = writer.Style;
            if (Properties.ShouldSerialize(writer, PropertyIndex.NullValue)) writer.Write("NullValue", m_nullValue);
			writer.WriteObject("Appearance", m_appearance, typeof(DigitalAppearance));
			if (Properties.ShouldSerialize(writer, PropertyIndex.ValueFormat)) writer.Write("ValueFormat", m_valueFormat); 
			if (Properties.ShouldSerialize(writer, PropertyIndex.ValuePadding)) writer.Write("ValuePadding", m_valuePadding);
			if (Properties.ShouldSerialize(writer, PropertyIndex.DataField)) writer.Write("DataField", m_dataField);
			SaveValue(writer);
            AfterSave(writer);
        }

        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader)
        {
            base.Load(reader);

            // DEVELOPEMENT: Load the properties managed by PropertyManager class
            Properties.Load(reader);

        PersistableStyle style = reader.Style;
            // Without StyleMerge, each setting missing from the stream is reset to its default; a
            // merge load keeps current values for missing settings.
            bool reset = (style & PersistableStyle.StyleMerge) == 0; bool read = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.NullValue)) { string t = null; read = reader.Read("NullValue", ref t); if (read) m_nullValue = Properties.Set(t, PropertyIndex.NullValue); } if (reset && !read) ResetNullValue();
            read = false; if (Properties.ShouldSerialize(reader, PropertyIndex.Appearance)) { DigitalAppearance t = (DigitalAppearance)reader.ReadObject("Appearance", m_appearance, typeof(DigitalAppearance), out read); if (read) m_appearance = t; }
            read = false; if (Properties.ShouldSerialize(reader, PropertyIndex.ValueFormat)) { string t = null; read = reader.Read("ValueFormat", ref t); if (read) m_valueFormat = Properties.Set(t, PropertyIndex.ValueFormat); } if (reset && !read) ResetValueFormat();
            read = false; if (Properties.ShouldSerialize(reader, PropertyIndex.ValuePadding)) { int t = default(int); read = reader.Read("ValuePadding", ref t); if (read) m_valuePadding = Properties.Set(t, PropertyIndex.ValuePadding); } if (reset && !read) ResetValuePadding();
            read = false; if (Properties.ShouldSerialize(reader, PropertyIndex.DataField)) { string t = null; read = reader.Read("DataField", ref t); if (read) m_dataField = Properties.Set(t, PropertyIndex.DataField); } if (reset && !read) ResetDataField();
            // Value has no reset branch, so a non-merge load without a stored value keeps the
            // existing value.
            if (Properties.ShouldSerialize(reader, PropertyIndex.Value)) LoadValue(reader);

            AfterLoad(reader);
        }
        /// <summary>
        /// Formats the specified <paramref name="value"/>. Performs exclusion of unsupported symbols.
        /// </summary>
        /// <param name="value">The value to format.</param>
        /// <param name="padding">The number of padding spaces.</param>
        /// <returns>The formatted string</returns>
        public string FormatValue(object value, int padding)
        {
            if (value == null) throw new ArgumentNullException(nameof(value));
            StringBuilder buffer = new StringBuilder();
            // The alias and format string are built into one composite item: padding 5 and format
            // "F1" give "{0,5:F1}", so 3.14159 renders as "  3.1". A negative padding left-aligns
            // instead of right-aligning.
            string valueFormat = string.Format("{{0,{0}:{1}}}", padding, this.ValueFormat);
            string valueString;
            try
            {
                valueString = string.Format(Culture, valueFormat, value);
            }
            catch
            {
                valueFormat = string.Format("{{0,{0}}}", padding);
                valueString = string.Format(Culture, valueFormat, value);
            }
            // Upper-casing happens only when the appearance lacks lowercase letters but has
            // uppercase ones, so "abc" can still be shown as "ABC" rather than being filtered out.
            // When both cases or neither are supported the text is left as is.
            if ((this.SupportedCharacterSet & CharacterSets.NonDigitLowerCaseCharacter) == 0 && (this.SupportedCharacterSet & CharacterSets.NonDigitUpperCaseCharacter) != 0) valueString = valueString.ToUpper();
            // Characters the appearance cannot draw are dropped, not replaced, so the result can
            // be shorter than the padded width: "-1.5" on a set without '-' becomes "1.5".
            foreach (char c in valueString)
                if (SupportCharacter(c)) buffer.Append(c);
            return buffer.ToString();
        }
         /// <summary>
        /// If the character is recognized, returns true.
        /// </summary>
        /// <param name="c">The character to check.</param>
        /// <returns>If the character is recognized, returns true, otherwise, returns false.</returns>
        public bool SupportCharacter(char c)
        {
            return ((IDigitalContainer)Appearance).SupportCharacter(c);
        }

        private string m_valueFormat;
		private object m_value;
        private string m_nullValue;
		private DigitalAppearance m_appearance;
		private Tree.GraphicalLayerRootNode m_digitalAppearanceLayer;


		private string m_dataField;
		
		private string DataField
		{
			set { m_dataField = Properties.Set<string>(value, PropertyIndex.DataField); } get { return m_dataField; }
		}
		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeDataField() { return Properties.IsSet(PropertyIndex.DataField); }
        [EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetDataField() { m_dataField = Properties.Reset<string>(PropertyIndex.DataField, null); }

		private void AfterSave(IPersistWriter writer)
		{
			// The stream is rewound so the state captured before saving is re-applied from its
			// start, undoing any changes made for serialization.
			this.m_lastSavedPropertyManager.Position = 0L;
			RestorePropertyManagers(new BinaryReader(m_lastSavedPropertyManager), 0, 0, false);

            PostSerialize();
		}

        private void AfterLoad(IPersistReader reader)
        {
            // PostSerialize runs before InitObjectsPostSerialization, so objects are set up only
            // after serialization state is finalized.
            PostSerialize();
            InitObjectsPostSerialization();
        }
        #endregion
    }
}
