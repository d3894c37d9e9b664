using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.CalculatedValues;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// The base of the indicators placed on a <see cref="Scale"/>: <see cref="Needle"/>,
	/// <see cref="Filler"/> and <see cref="Marker"/>.
	/// </summary>
	/// <remarks>
	/// An indicator shows its <see cref="Value"/>. A new value is either committed at once or,
	/// when <see cref="AnimationSpan"/> is set on a visible gauge, played from the value shown so
	/// far and committed when the animation ends. Committing a value raises the gauge's
	/// ValueChanged event and the RangeEntered / RangeLeft events of the sections of the scale
	/// that the value enters or leaves.
	/// </remarks>
	[TypeConverter(typeof(MainIndicatorTypeConverter))]
	public abstract class Indicator : BaseElementItem, IIndicator, IScaleElement, IMainObject, IHasFormat, IDisposable, IPropertyManagerContainer
	{
		#region Constants and fields

		private const double c_defaultValue = 0d;
		private const double c_defaultNullValue = 0d;
		private const bool c_defaultMain = false;
		private const bool c_defaultDraggable = false;
		private const bool c_defaultSnap = false;
		private const bool c_defaultUseRangeColor = false;

		private static class PropertyIndex
		{
			public const int Value = 0;
			public const int NullValue = 1;
			public const int Main = 2;
			public const int Draggable = 3;
			public const int Snap = 4;
			public const int AnimationSpan = 5;
			public const int UseRangeColor = 6;
			public const int Format = 7;
		}

		private static readonly string[] PropertyNames = new string[]
		{
			"Value",
			"NullValue",
			"Main",
			"Draggable",
			"Snap",
			"AnimationSpan",
			"UseRangeColor",
			"Format"
		};

		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { PropertyIndex.Value, PropertyIndex.Format });

		private object m_value;
		private double m_finalValue;
		private double m_nullValue;
		private bool m_main;
		private bool m_draggable;
		private bool m_snap;
		private TimeSpan m_animationSpan;
		private bool m_useRangeColor;
		private System.Windows.Forms.Cursor m_draggableCursor;
		private ValueFormat m_format;
		private Scale m_relatedScale;
		private AnimationPlayer m_player;
		private EventHandler m_underlyingValueChanged;

		#endregion

		#region Construction

		internal Indicator(Color color)
			: base(color)
		{
			m_value = c_defaultValue;
			m_finalValue = c_defaultValue;
			m_nullValue = c_defaultNullValue;
			m_main = c_defaultMain;
			m_draggable = c_defaultDraggable;
			m_snap = c_defaultSnap;
			m_animationSpan = TimeSpan.Zero;
			m_useRangeColor = c_defaultUseRangeColor;
			m_draggableCursor = System.Windows.Forms.Cursors.Hand;
			m_format = new ValueFormat(this);
		}

		internal Indicator()
			: this(Color.Empty)
		{
		}

		#endregion

		#region Scale and gauge

		Scale IScaleElement.ParentScale
		{
			get { return m_relatedScale; }
			set { m_relatedScale = value; }
		}

		/// <summary>
		/// Gets the scale the indicator is placed on, or null.
		/// </summary>
		internal Scale RelatedScale
		{
			get { return m_relatedScale; }
		}

		internal override BaseGauge RelatedGauge
		{
			get { return m_relatedScale != null ? m_relatedScale.RelatedGauge : null; }
		}

		internal override PaletteMappingTarget PaletteTarget
		{
			get { return PaletteMappingTarget.Indicator; }
		}

		#endregion

		#region Value

		/// <summary>
		/// Gets or sets the value shown by the indicator: a number, a text holding a number, or a
		/// calculated value. A null value is drawn as <see cref="NullValue"/>.
		/// </summary>
		[Bindable(true)]
		[RefreshProperties(RefreshProperties.All)]
		[NotifyParentProperty(true)]
		[TypeConverter(typeof(BindableObjectTypeConverter))]
		[Editor("DravoTec.Designer.Gauge.DataBoundValueEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[EldevexCategory(EldevexCategoryType.Data)]
		[EldevexDescription("Indicator.Value")]
		public object Value
		{
			get { return m_value; }
			set
			{
				double displayedBefore = ValueDisplayed;
				StopAnimation();

				// A calculated value stops driving this indicator once replaced.
				if (m_value is CalculatedValue && !ReferenceEquals(m_value, value))
					((CalculatedValue)m_value).Dispose();
				m_value = Properties.Set(value, PropertyIndex.Value);
				if (value is CalculatedValue)
					GaugeUtils.AttachCalculatedValue(this, (CalculatedValue)value);

				OnUnderlyingValueChanged();

				double target = GetNumericalValue();
				if (CanAnimate(displayedBefore, target))
				{
					m_player = new AnimationPlayer(this, displayedBefore);
					m_player.Start();
					InvalidateGauge();
				}
				else
				{
					SetFinalValue(new NumericalValue(target, NullValue, false), false);
				}
			}
		}

		/// <summary>
		/// The value as a number; a null or empty value gives <see cref="NullValue"/>.
		/// </summary>
		internal double GetNumericalValue()
		{
			if (m_value is Value)
				return ((Value)m_value).CurrentValue;
			return new NumericalValue(m_value, NullValue, false).CurrentValue;
		}

		/// <summary>
		/// The value drawn now: the value being played while an animation runs, the value
		/// otherwise.
		/// </summary>
		internal double ValueDisplayed
		{
			get
			{
				if (m_player != null && m_player.IsPlaying)
					return m_player.CurrentPlayedValue;
				return GetNumericalValue();
			}
		}

		/// <summary>
		/// Commits a value: it becomes the value of the indicator when it differs from it, and
		/// the value and range events are raised when the committed number changed.
		/// </summary>
		/// <param name="value">The value to commit.</param>
		/// <param name="stopAnimation">True to stop an animation still running.</param>
		internal void SetFinalValue(NumericalValue value, bool stopAnimation)
		{
			if (stopAnimation)
				StopAnimation();

			if (GetNumericalValue() != value.CurrentValue)
			{
				if (m_value is CalculatedValue)
					((CalculatedValue)m_value).Dispose();
				m_value = Properties.Set(value.UnderlyingValue, PropertyIndex.Value);
				OnUnderlyingValueChanged();
			}

			CommitFinalValue(value.CurrentValue);
			InvalidateGauge();
		}

		private void CommitFinalValue(double newValue)
		{
			double previous = m_finalValue;
			m_finalValue = newValue;
			if (previous.Equals(newValue))
				return;

			Gauge gauge = RelatedGauge as Gauge;
			if (gauge == null)
				return;

			if (m_relatedScale != null)
			{
				foreach (Section section in m_relatedScale.Sections)
				{
					bool wasInside = IsInRange(section, previous);
					bool isInside = IsInRange(section, newValue);
					if (!wasInside && isInside)
						gauge.OnRangeEntered(new RangeEventArgs(section, this));
					else if (wasInside && !isInside)
						gauge.OnRangeLeft(new RangeEventArgs(section, this));
				}
			}
			gauge.OnValueChanged(new IndicatorEventArgs(this));
		}

		private static bool IsInRange(IRange range, double value)
		{
			return !double.IsNaN(value) && value >= range.MinValue && value <= range.MaxValue;
		}

		/// <summary>
		/// Called when the value shown changed without a new value being set (an animation frame,
		/// a calculated value whose source changed).
		/// </summary>
		internal void NotifyThatDisplayedValueHasChanged()
		{
			if (m_player == null || !m_player.IsPlaying)
			{
				double current = GetNumericalValue();
				if (!current.Equals(m_finalValue))
					CommitFinalValue(current);
			}
			InvalidateGauge();
		}

		private bool CanAnimate(double from, double to)
		{
			if (m_animationSpan <= TimeSpan.Zero || from == to || double.IsNaN(from) || double.IsNaN(to))
				return false;
			Gauge gauge = RelatedGauge as Gauge;
			return gauge != null && gauge.AnimationEnabled;
		}

		private void StopAnimation()
		{
			if (m_player != null)
			{
				AnimationPlayer player = m_player;
				m_player = null;
				player.Stop();
				player.Dispose();
			}
		}

		private void OnUnderlyingValueChanged()
		{
			if (m_underlyingValueChanged != null)
				m_underlyingValueChanged(this, EventArgs.Empty);
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public bool ShouldSerializeValue()
		{
			BaseGauge gauge = RelatedGauge;
			if (gauge != null && gauge.BindingManager.HasDataBinding(this, "Value"))
				return true;
			return Properties.IsSet(PropertyIndex.Value);
		}

		[EditorBrowsable(EditorBrowsableState.Never), HiddenAPI]
		public void ResetValue()
		{
			// The binding goes first, so the data source does not overwrite the default.
			BaseGauge gauge = RelatedGauge;
			if (gauge != null)
				gauge.BindingManager.RemoveDataBinding(this, "Value");
			Value = c_defaultValue;
			Properties.Reset(PropertyIndex.Value, (object)c_defaultValue);
		}

		/// <summary>
		/// Gets or sets the number drawn for a null value.
		/// </summary>
		[DefaultValue(c_defaultNullValue)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Data)]
		[EldevexDescription("Indicator.NullValue")]
		public double NullValue
		{
			get { return m_nullValue; }
			set
			{
				m_nullValue = Properties.Set(value, PropertyIndex.NullValue);
				NotifyThatDisplayedValueHasChanged();
			}
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeNullValue() { return Properties.IsSet(PropertyIndex.NullValue); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetNullValue() { m_nullValue = Properties.Reset(PropertyIndex.NullValue, c_defaultNullValue); NotifyThatDisplayedValueHasChanged(); }

		/// <summary>
		/// Gets or sets the time a change of value takes to be played; zero shows new values at
		/// once.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.AnimationSpan")]
		public TimeSpan AnimationSpan
		{
			get { return m_animationSpan; }
			set
			{
				if (value < TimeSpan.Zero)
					throw new ArgumentException("The animation span should not be negative.");
				m_animationSpan = Properties.Set(value, PropertyIndex.AnimationSpan);
			}
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeAnimationSpan() { return Properties.IsSet(PropertyIndex.AnimationSpan); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetAnimationSpan() { m_animationSpan = Properties.Reset(PropertyIndex.AnimationSpan, TimeSpan.Zero); }

		#endregion

		#region IIndicator

		object IIndicator.DisplayedValue
		{
			get { return ValueDisplayed; }
		}

		double IIndicator.NumericalValue
		{
			get { return GetNumericalValue(); }
			set { Value = value; }
		}

		/// <summary>
		/// Formats a value with the format of the indicator.
		/// </summary>
		public string FormatValue(object value)
		{
			double number = value is Value ? ((Value)value).CurrentValue : new NumericalValue(value, NullValue, false).CurrentValue;
			return Format.FormatValue(number);
		}

		/// <summary>
		/// Occurs when <see cref="Value"/> is given a new value.
		/// </summary>
		public event EventHandler UnderlyingValueChanged
		{
			add { m_underlyingValueChanged += value; }
			remove { m_underlyingValueChanged -= value; }
		}

		#endregion

		#region Format

		/// <summary>
		/// Gets the format of the value; until set, it follows the format of the scale's
		/// tickmarks.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.Format")]
		public ValueFormat Format
		{
			get { return m_format; }
		}

		IHasFormat IHasFormat.FormatLink
		{
			get { return m_relatedScale != null ? m_relatedScale.Tickmarks : null; }
		}

		BaseSection IHasFormat.RelatedBaseSection
		{
			get { return m_relatedScale; }
		}

		#endregion

		#region Main

		/// <summary>
		/// Gets or sets whether this is the main indicator of the gauge. Setting it takes the main
		/// status from the other indicators of the gauge.
		/// </summary>
		[DefaultValue(c_defaultMain)]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.Main")]
		public bool Main
		{
			get { return m_main; }
			set
			{
				m_main = Properties.Set(value, PropertyIndex.Main);
				UpdateMainStatus();
				InvalidateGauge();
			}
		}

		/// <summary>
		/// A main indicator makes the other indicators of its gauge not main.
		/// </summary>
		public void UpdateMainStatus()
		{
			if (!m_main)
				return;
			Gauge gauge = RelatedGauge as Gauge;
			if (gauge == null)
				return;
			foreach (Scale scale in gauge.GetScales())
			{
				foreach (Indicator indicator in scale.Indicators)
				{
					if (indicator != this && indicator.m_main)
						indicator.m_main = indicator.Properties.Set(false, PropertyIndex.Main);
				}
			}
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeMain() { return Properties.IsSet(PropertyIndex.Main); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetMain() { m_main = Properties.Reset(PropertyIndex.Main, c_defaultMain); InvalidateGauge(); }

		#endregion

		#region Interaction

		/// <summary>
		/// Gets or sets whether the user can drag the indicator to change its value.
		/// </summary>
		[DefaultValue(c_defaultDraggable)]
		[NotifyParentProperty(true)]
		[RefreshProperties(RefreshProperties.All)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.Draggable")]
		public bool Draggable
		{
			get { return m_draggable; }
			set { m_draggable = Properties.Set(value, PropertyIndex.Draggable); }
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeDraggable() { return Properties.IsSet(PropertyIndex.Draggable); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetDraggable() { m_draggable = Properties.Reset(PropertyIndex.Draggable, c_defaultDraggable); }

		/// <summary>
		/// Gets or sets the cursor shown over a draggable indicator.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.DraggableCursor")]
		public System.Windows.Forms.Cursor DraggableCursor
		{
			get { return m_draggableCursor; }
			set { m_draggableCursor = value; }
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeDraggableCursor() { return m_draggableCursor != System.Windows.Forms.Cursors.Hand; }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetDraggableCursor() { m_draggableCursor = System.Windows.Forms.Cursors.Hand; }

		/// <summary>
		/// Gets or sets whether a click on the gauge moves the indicator to the value under the
		/// mouse.
		/// </summary>
		[DefaultValue(c_defaultSnap)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.Snap")]
		public bool Snap
		{
			get { return m_snap; }
			set { m_snap = Properties.Set(value, PropertyIndex.Snap); }
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeSnap() { return Properties.IsSet(PropertyIndex.Snap); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSnap() { m_snap = Properties.Reset(PropertyIndex.Snap, c_defaultSnap); }

		/// <summary>
		/// How the user changes the value with the mouse: by dragging, by clicking, or not at all.
		/// </summary>
		internal IndicatorInteraction Interaction
		{
			get
			{
				if (m_draggable)
					return IndicatorInteraction.Drag;
				if (m_snap)
					return IndicatorInteraction.Click;
				return IndicatorInteraction.None;
			}
		}

		/// <summary>
		/// True when the indicator has parts that are dragged separately.
		/// </summary>
		internal virtual bool SupportSubHitZone
		{
			get { return false; }
		}

		/// <summary>
		/// The hit-test targets whose hits count as hits on this indicator.
		/// </summary>
		protected virtual IHitTestTarget[] GetLinksToIndicator()
		{
			return new IHitTestTarget[] { this };
		}

		/// <summary>
		/// Gets or sets the tooltip shown over the indicator.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Indicator.ToolTip")]
		public string ToolTip
		{
			get { return ((IHitTestTarget)this).ToolTip; }
			set { ((IHitTestTarget)this).ToolTip = value; }
		}

		#endregion

		#region Range colour

		/// <summary>
		/// Gets or sets whether the indicator takes the colour of the section its value is in.
		/// </summary>
		[DefaultValue(c_defaultUseRangeColor)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Indicator.UseRangeColor")]
		public bool UseRangeColor
		{
			get { return m_useRangeColor; }
			set
			{
				m_useRangeColor = Properties.Set(value, PropertyIndex.UseRangeColor);
				InvalidateGauge();
			}
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeUseRangeColor() { return Properties.IsSet(PropertyIndex.UseRangeColor); }

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetUseRangeColor() { m_useRangeColor = Properties.Reset(PropertyIndex.UseRangeColor, c_defaultUseRangeColor); InvalidateGauge(); }

		/// <summary>
		/// With UseRangeColor, the colour of the top-most visible section holding the value shown.
		/// </summary>
		internal override Color AppliedColorImpl
		{
			get
			{
				if (m_useRangeColor && m_relatedScale != null)
				{
					double value = ValueDisplayed;
					Section[] sections = new Section[m_relatedScale.Sections.Count];
					((System.Collections.ICollection)m_relatedScale.Sections).CopyTo(sections, 0);
					for (int i = sections.Length - 1; i >= 0; i--)
					{
						if (sections[i].Visible && IsInRange(sections[i], value))
							return ((IColorable)sections[i]).AppliedColor;
					}
				}
				return base.AppliedColorImpl;
			}
		}

		/// <summary>
		/// Cuts the part of the scale the indicator covers into the parts lying in the visible
		/// sections and the rest; null when the range colour is not used. The part runs from the
		/// origin of a filler (the scale minimum for the other indicators) to the value shown.
		/// </summary>
		internal RangeIntervalCollection CreateRangeIntervals(bool useRangeColor)
		{
			if (!useRangeColor || m_relatedScale == null)
				return null;

			double origin = m_relatedScale.Min;
			Filler filler = this as Filler;
			if (filler != null && filler.Origin == FillerOrigin.CustomOrigin)
				origin = m_relatedScale.GetValueInRange(filler.OriginCustom);
			double value = m_relatedScale.GetValueInRange(ValueDisplayed);

			System.Collections.ArrayList sections = new System.Collections.ArrayList();
			foreach (Section section in m_relatedScale.Sections)
			{
				if (section.Visible)
					sections.Add(section);
			}

			RangeInterval baseInterval = new RangeInterval(m_relatedScale, Math.Min(origin, value), Math.Max(origin, value), true, true);
			RangeIntervalBuilder builder = new RangeIntervalBuilder(baseInterval, (IRange[])sections.ToArray(typeof(IRange)));
			return builder.CreateIntervals();
		}

		#endregion

		#region Tree

		/// <summary>
		/// The leaves of the indicator are rebuilt by the derived indicators on each update.
		/// </summary>
		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			base.rootNode_Update(sender, e);
			RootNode.Items.Clear();
		}

		#endregion

		#region IDisposable

		void IDisposable.Dispose()
		{
			StopAnimation();
			if (m_value is CalculatedValue)
				((CalculatedValue)m_value).Dispose();
		}

		#endregion

		#region Property managers and persistence

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection(1);
			containers.Add(m_format, PropertyIndex.Format);
			return containers;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			Properties.Save(writer);

			// The value is stored as the number it stands for.
			if (Properties.ShouldSerialize(writer, PropertyIndex.Value))
				writer.Write("Value", GetNumericalValue());
			if (Properties.ShouldSerialize(writer, PropertyIndex.NullValue))
				writer.Write("NullValue", m_nullValue);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Main))
				writer.Write("Main", m_main);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Draggable))
				writer.Write("Draggable", m_draggable);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Snap))
				writer.Write("Snap", m_snap);
			if (Properties.ShouldSerialize(writer, PropertyIndex.AnimationSpan))
				writer.Write("AnimationSpan", m_animationSpan.Ticks);
			if (Properties.ShouldSerialize(writer, PropertyIndex.UseRangeColor))
				writer.Write("UseRangeColor", m_useRangeColor);
			writer.WriteObject("Format", m_format, typeof(ValueFormat));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			Properties.Load(reader);
			bool reset = (reader.Style & PersistableStyle.KeepOldValues) == 0;
			bool found = false;

			if (Properties.ShouldSerialize(reader, PropertyIndex.Value))
			{
				double value = 0;
				found = reader.Read("Value", ref value);
				if (found)
				{
					StopAnimation();
					m_value = Properties.Set((object)value, PropertyIndex.Value);
					m_finalValue = value;
				}
			}
			if (reset && !found)
			{
				StopAnimation();
				m_value = Properties.Reset(PropertyIndex.Value, (object)c_defaultValue);
				m_finalValue = c_defaultValue;
			}

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.NullValue))
			{
				double nullValue = 0;
				found = reader.Read("NullValue", ref nullValue);
				if (found)
					m_nullValue = Properties.Set(nullValue, PropertyIndex.NullValue);
			}
			if (reset && !found)
				m_nullValue = Properties.Reset(PropertyIndex.NullValue, c_defaultNullValue);

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Main))
			{
				bool main = false;
				found = reader.Read("Main", ref main);
				if (found)
					m_main = Properties.Set(main, PropertyIndex.Main);
			}
			if (reset && !found)
				m_main = Properties.Reset(PropertyIndex.Main, c_defaultMain);

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Draggable))
			{
				bool draggable = false;
				found = reader.Read("Draggable", ref draggable);
				if (found)
					m_draggable = Properties.Set(draggable, PropertyIndex.Draggable);
			}
			if (reset && !found)
				ResetDraggable();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Snap))
			{
				bool snap = false;
				found = reader.Read("Snap", ref snap);
				if (found)
					m_snap = Properties.Set(snap, PropertyIndex.Snap);
			}
			if (reset && !found)
				ResetSnap();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.AnimationSpan))
			{
				long ticks = 0;
				found = reader.Read("AnimationSpan", ref ticks);
				if (found)
					m_animationSpan = Properties.Set(new TimeSpan(ticks), PropertyIndex.AnimationSpan);
			}
			if (reset && !found)
				ResetAnimationSpan();

			found = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.UseRangeColor))
			{
				bool useRangeColor = false;
				found = reader.Read("UseRangeColor", ref useRangeColor);
				if (found)
					m_useRangeColor = Properties.Set(useRangeColor, PropertyIndex.UseRangeColor);
			}
			if (reset && !found)
				m_useRangeColor = Properties.Reset(PropertyIndex.UseRangeColor, c_defaultUseRangeColor);

			if (Properties.ShouldSerialize(reader, PropertyIndex.Format))
				reader.ReadObject("Format", m_format, typeof(ValueFormat), out found);
		}

		#endregion
	}
}
