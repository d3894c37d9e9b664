using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
    /// <summary>
    /// 	The range is a fundamental concept in the Gauge. A range connects a min and a max
    ///     value. Ranges appear in scales because this way we can assign multiple values to the scale's ticks. A range also works on <see cref="T:DravoTec.WinForms.Gauge.LightIndicator"/>,
    ///     as this indicator can do different things if the value hits its range. Finally,
    ///     ranges are useful in the colored bands, which are scale added gizmos. We can configure
    ///     a color for a range.
    /// </summary>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.BaseElementItem"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.IRange"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.IInterval"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.IElement"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Designer.Services.IGaugeServiceProviderContainer"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.IViewable"/>
    /// <seealso cref="T:SysaVo.WinForms.Internal.IPersistable"/>
    /// <seealso cref="T:SysaVo.WinForms.Internal.IPropertyManagerContainer"/>
    [DefaultProperty("Min"), 
     TypeConverter(typeof(InstanceDescriptorElementTypeConverter))]
    public abstract class Range :
        BaseElementItem,
        IRange,
        IPropertyManagerContainer
    {
        #region Members

        /// <summary>
        /// Bounds used by the parameterless constructor: 0 to 100.
        /// </summary>
        internal const double c_defaultMin = 0, c_defaultMax = 100;

        double m_min, m_max;

        private event EventHandler MinChangedEvent;
        private event EventHandler MaxChangedEvent;
        private PropertyManager Properties = new PropertyManager(PropertyNames);

        static readonly string[] PropertyNames = new string[] {
            "Min",
            "Max"
        };
        private static class PropertyIndex
        {
            public const int Min = 0;
            public const int Max = 1;
        };
        #endregion

        #region Constructors
        internal Range() : this(c_defaultMin, c_defaultMax) { }
        internal Range(double min, double max) : this(min, max, Color.Empty) { }
        internal Range(double min, double max, Color color)
            : base(color)
        {
            // Assigned through the properties, so the set flags and invalidation apply during
            // construction as well. No handler can be attached yet, so the change events reach
            // nobody.
            Min = min;
            Max = max;
        }

        #endregion

        #region IRange Members
        /// <summary>
        /// Explicit interface members expose the internal abstract members below without making
        /// them public.
        /// </summary>
        Scale IRange.RelatedScale
        {
            get { return RelatedScale; }
        }
        IColorable IRange.Support
        {
            get { return Support; }
        }
        bool IInterval.IsMinValueClose
        {
            get { return IsMinValueClose; }
        }
        bool IInterval.IsMaxValueClose
        {
            get { return IsMaxValueClose; }
        }

        #region Collection handling
        #region Ranges

        #region Events

        ///<summary>
        /// Occurs when the minimum value changed.
        ///</summary>
        public event EventHandler MinChanged
        {
            add { MinChangedEvent += value; }
            remove { MinChangedEvent -= value; }
        }

        ///<summary>
        /// Occurs when the maximum value changed.
        ///</summary>
        public event EventHandler MaxChanged
        {
            add { MaxChangedEvent += value; }
            remove { MaxChangedEvent -= value; }
        }
        #endregion
        #endregion
        #endregion
        #endregion

        #region Object overrides

        /// <summary>
        /// Returns a <see cref="System.String"/> that represents the current <see cref="System.Object"/>.
        /// </summary>
        /// <returns>
        /// A <see cref="System.String"/> that represents the current <see cref="System.Object"/>.
        /// </returns>
        public override string ToString()
        {
            return GaugeUtils.RangeToString(this);
        }

        #endregion

        #region IPersistable callback templates

        /// <summary>
        /// Hook that lets subclasses substitute the persistence context used for Min and Max. The
        /// base returns the given one unchanged.
        /// </summary>
        internal virtual IPersistBase GetPersistBaseForMinAndMax(bool bSaving, IPersistBase pers)
        {
            return pers;
        }
        #endregion

        #region Range members
        #region Inherited

        /// <summary>
        /// Gets the related scale.
        /// </summary>
        /// <value>The related scale.</value>
        internal abstract Scale RelatedScale { get; }
        internal abstract IColorable Support { get; }
        internal abstract bool IsMinValueClose { get; }
        internal abstract bool IsMaxValueClose { get; }
        #endregion
        #region Items

        /// <summary>
        ///     Gets or sets the actual min for the range.
        /// </summary>
        /// <value> The minimum value. </value>
        [EldevexCategory(EldevexCategoryType.Behavior),
            NotifyParentProperty(true),

            TypeConverter(typeof(BindableDoubleTypeConverter)),
            Editor("DravoTec.Designer.Gauge.DataBoundPropertyEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
        EldevexDescription("Range.Min"),
        RefreshProperties(RefreshProperties.All),
        Bindable(true)]
        public virtual double Min
        {
            get { return m_min; }
            set
            {
                m_min = Properties.Set(value, PropertyIndex.Min);
                // Raised after the new value is stored, so handlers see the new Min. It is raised
                // even when the value is unchanged.
                if(MinChangedEvent != null) MinChangedEvent(this, EventArgs.Empty);
                InvalidateGauge();
            }
        }
        internal bool IsMinSet()
        {
            return Properties.IsSet(PropertyIndex.Min);
        }

        /// <summary>
        /// Unlike the public ResetMin, this takes the default from the caller, and it neither
        /// repaints nor raises MinChanged.
        /// </summary>
        internal void ResetMin(double min)
        {
            m_min = Properties.Reset(PropertyIndex.Min, min);
        }
        [EditorBrowsable(EditorBrowsableState.Never), Browsable(false), 
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double MinValue
        {
            // Min and Max may be stored in either order, and MinValue and MaxValue give the
            // ordered bounds. For example, Min 80 and Max 20 give MinValue 20 and MaxValue 80.
            get { return Math.Min(Min, Max); }
        }


        /// <summary>
        ///     Gets or sets the actual max for the range.
        /// </summary>
        /// <value> The maximum value. </value>
        [EldevexCategory(EldevexCategoryType.Behavior),
            NotifyParentProperty(true),

       TypeConverter(typeof(BindableDoubleTypeConverter)),
           Editor("DravoTec.Designer.Gauge.DataBoundPropertyEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
        Bindable(true),
        EldevexDescription("Range.Max"),
        RefreshProperties(RefreshProperties.All),
        ]
        public virtual double Max
        {
            get { return m_max; }
            set
            {
                m_max = Properties.Set(value, PropertyIndex.Max);
                // Same rule as MinChanged: raised after storing, even when the value is unchanged.
                if(MaxChangedEvent != null) MaxChangedEvent(this, EventArgs.Empty);
                InvalidateGauge();
            }
        }
        internal bool IsMaxSet()
        {
            return Properties.IsSet(PropertyIndex.Max);
        }
        /// <summary>
        /// Caller supplies the default; no repaint and no MaxChanged.
        /// </summary>
        internal void ResetMax(double max)
        {
            m_max = Properties.Reset(PropertyIndex.Max, max);
        }


        [EditorBrowsable(EditorBrowsableState.Never), Browsable(false), 
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public double MaxValue
        {
            // Larger of the two stored bounds, whichever property holds it.
            get { return Math.Max(Min, Max); }
        }

#endregion
#region Utility

        private void Repaint()
        {
            InvalidateGauge();
        }

        #endregion
        #endregion

        #region IPropertyManagerContainer

        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            // This object's state is written at the given level and index before the base writes
            // at level + 1, index 0. RestorePropertyManagers must read in the same order.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
            // Base flags are combined with this object's own flags.
            isAnyPropertySet |= Properties.IsAnySet;
            isAnyPropertyDirty |= Properties.IsAnyDirty;
        }

        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index,
            bool reverseOperations)
        {
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }
        /// <summary>
        /// Resets the dirty.
        /// </summary>
        protected override void ResetDirty()
        {
            base.ResetDirty();
            Properties.ResetDirty();
        }
        /// <summary>
        /// Makes the set dirty.
        /// </summary>
        protected override void MakeSetDirty()
        {
            base.MakeSetDirty();
            Properties.MakeSetDirty();
        }
        #endregion

        #region IPersistable

        /// <summary>
        /// Saves to the specified writer, to be stored in the output stream.
        /// </summary>
        /// <param name="writer"> </param>
        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer)
        {
            base.Save(writer);
            Properties.Save(writer);
            // Each bound is written only when the manager reports it should be serialized for this
            // writer.
            if(Properties.ShouldSerialize(writer, PropertyIndex.Min))
                writer.Write("Min", m_min);
            if(Properties.ShouldSerialize(writer, PropertyIndex.Max))
                writer.Write("Max", m_max);
        }

        /// <summary>
        /// Loads from the specified reader, from the input stream.
        /// It replaces the previous content of the object - no clean is performed, so any missing content would result in a previous reference being kept.
        /// </summary>
        /// <param name="reader"> </param>
        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader)
        {
            base.Load(reader);
            Properties.Load(reader);
            IPersistBase pers = reader;
            // reset is true when ClearOnRead is not set. Then a bound missing from the stream is
            // reset rather than keeping its previous value.
            bool reset = (pers.Style & PersistableStyle.ClearOnRead) == 0;
            bool objReaded = false;
            if(Properties.ShouldSerialize(reader, PropertyIndex.Min))
            {
                Double o = default(Double);
                objReaded = reader.Read("Min", ref o);
                // The field is assigned directly, so loading raises no MinChanged and triggers no
                // invalidation here.
                if(objReaded) m_min = Properties.Set(o, PropertyIndex.Min);
            }
            if(reset && !objReaded)
                ResetMin();
            // Cleared so the result of reading Min does not count for Max.
            objReaded = false;
            if(Properties.ShouldSerialize(reader, PropertyIndex.Max))
            {
                Double o = default(Double);
                objReaded = reader.Read("Max", ref o);
                if(objReaded) m_max = Properties.Set(o, PropertyIndex.Max);
            }
            if(reset && !objReaded)
                ResetMax();
        }

        /// <summary>
        /// The designer finds this by name through reflection, so the name is excluded from
        /// renaming.
        /// </summary>
        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeMin()
        {
            return Properties.IsSet(PropertyIndex.Min);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetMin()
        {
            // Restores 0 and repaints. The field is set directly, so MinChanged is not raised.
            m_min = Properties.Reset(PropertyIndex.Min, c_defaultMin); Repaint();
        }

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeMax()
        {
            return Properties.IsSet(PropertyIndex.Max);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetMax()
        {
            // The field is set directly, so MaxChanged is not raised.
            m_max = Properties.Reset(PropertyIndex.Max, c_defaultMax); Repaint();
        }
        #endregion
    }
}
