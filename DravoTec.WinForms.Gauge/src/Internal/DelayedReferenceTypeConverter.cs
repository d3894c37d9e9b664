using System;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Internal
{
    /// <summary>
    /// Base class for all delayed (resolved-in-runtime) references to its gauge properties.
    /// </summary>
    [System.ComponentModel.TypeConverter(typeof(DelayedReferenceTypeConverter))]
    public abstract class BaseDelayedReference : IPersistable, IPropertyManagerContainer
    {
        /// <summary>
        /// Represents a null index
        /// </summary>
        public const int NullIndex = -1;

        /// <summary>
        /// Gets name of a property
        /// </summary>
        /// <returns></returns>
        public abstract string GetPropertyName();
        /// <summary>
        /// Gets reference type
        /// </summary>
        public abstract DelayedReferenceType GetReferenceType();
        /// <summary>
        /// Gets real property type
        /// </summary>
        /// <returns></returns>
        public abstract Type GetPropertyType();

        #region Standard implementation
        /// <summary>
        /// Slot positions into PropertyNames; each class in the hierarchy keeps its own manager
        /// with its own slots.
        /// </summary>
        private static class PropertyIndex
        {
            public const int GaugeIndex = 0;
        }

        private static readonly string[] PropertyNames = new string[] {
                                                                "GaugeIndex"
                                                          };
        private PropertyManager Properties = new PropertyManager(PropertyNames);

        /// <summary>
        /// Creates new instance of DelayedReference and intializes its fields.
        /// </summary>
        /// <param name="gaugeIndex">Index of a gauge which contains required property.</param>
        protected BaseDelayedReference(int gaugeIndex)
        {
            GaugeIndex = gaugeIndex;
        }

        /// <summary>
        /// Creates new instance of DelayedReference and intializes its fields.
        /// </summary>
        protected BaseDelayedReference():this(NullIndex)
        {

        }

        /// <summary>
        /// Index of a gauge which contains required property.
        /// </summary>
        [System.ComponentModel.DefaultValue(NullIndex)]
        public int GaugeIndex
        {
            get
            {
                return m_gaugeIndex;
            }
            set
            {
                // Only non-negative indexes or NullIndex (-1) are accepted; -1 means the property
                // is on the outer gauge itself.
                if (value < 0 && value != NullIndex)
                {
                    throw new ArgumentOutOfRangeException();

                }
                // Stored through the property manager so the value is marked as set and later
                // serialized.
                m_gaugeIndex = Properties.Set<int>(value, PropertyIndex.GaugeIndex);
            }
        }

        /// <summary>
        /// Returns a string representation of a DelayedReference.
        /// </summary>
        /// <returns>String representation of a object.</returns>
        public override string ToString()
        {
            return String.Format("{0} ({1})", GetType().Name, GetPropertyName());
        }
        #endregion

        protected int m_gaugeIndex;

        #region IPropertyManagerContainer Members
        private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        /// <summary>
        /// Saves this level's state; derived classes save theirs first and call this with level +
        /// 1.
        /// </summary>
        [CLSCompliant(false)]
        protected virtual void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            Properties.SaveState( savedPropertyManagers, level, index );

            isAnyPropertySet = Properties.IsAnySet;
            isAnyPropertyDirty = Properties.IsAnyDirty;
        }

        void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
        }

        [CLSCompliant(false)]
        protected virtual void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            Properties.RestoreFromState( savedPropertyManagers, level, index );
        }

        void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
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

        #region IPersistable Members
        void IPersistable.Save( SysaVo.WinForms.Internal.IPersistWriter writer )
        {
            Save(writer);
        }

        [CLSCompliant(false)]
        protected virtual void Save(SysaVo.WinForms.Internal.IPersistWriter writer)
        {
            Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.GaugeIndex))
            {
                writer.Write( "GaugeIndex", m_gaugeIndex );
            }
        }

        void IPersistable.Load( SysaVo.WinForms.Internal.IPersistReader reader )
        {
            Load(reader);
        }

        [CLSCompliant(false)]
        protected virtual void Load(SysaVo.WinForms.Internal.IPersistReader reader)
        {
            Properties.Load(reader);

            SysaVo.WinForms.Internal.PersistableStyle style = reader.Style;

            // Missing values are reset to defaults only when loading is neither Table nor Style
            // persistence; those styles leave unlisted values untouched.
            bool resetMissing = ( style & ( SysaVo.WinForms.Internal.PersistableStyle.Table | SysaVo.WinForms.Internal.PersistableStyle.Style ) ) == 0;
            bool loaded = false;

            if( Properties.ShouldSerialize( reader, PropertyIndex.GaugeIndex ) )
            {
                int v = 0;
                loaded = reader.Read( "GaugeIndex", ref v );
                if( loaded )
                	m_gaugeIndex = Properties.Set<int>( v, PropertyIndex.GaugeIndex );
            }
            // A missing GaugeIndex falls back to NullIndex.
            if( resetMissing && !loaded )
            	ResetGaugeIndex();
        }

        /// <summary />
        [System.Reflection.Obfuscation( Exclude=true )]
        private bool ShouldSerializeGaugeIndex()
        {
            return Properties.IsSet( PropertyIndex.GaugeIndex );
        }

        /// <summary />
        [System.ComponentModel.EditorBrowsable( System.ComponentModel.EditorBrowsableState.Never )]
        public void ResetGaugeIndex()
        {
            m_gaugeIndex = Properties.Reset<int>( PropertyIndex.GaugeIndex, NullIndex );
        }

        #endregion
    }

    /// <summary>
    /// Base class for all delayed (resolved-in-runtime) references to its gauge properties with known index.
    /// </summary>
    public abstract class DelayedReference : BaseDelayedReference, SysaVo.WinForms.Internal.IPropertyManagerContainer
    {
        /// <summary>
        /// Default restored by ResetReferenceType, matching the DefaultValue on ReferenceType.
        /// </summary>
        protected const DelayedReferenceType c_defaultType = DelayedReferenceType.Gauge;

		#region Standard implementation
        private static class PropertyIndex
        {
            public const int ReferenceType = 0;
            public const int PropertyName = 1;
        }

        private static readonly string[] PropertyNames = new string[] {
                                                           "ReferenceType",
														   "PropertyName"
                                                      };
        private PropertyManager Properties = new PropertyManager(PropertyNames);

        /// <summary>
		/// Creates new instance of DelayedReference and intializes its fields.
		/// </summary>
		/// <param name="type">Reference type.</param>
		/// <param name="propertyName">Name of a property which value is necessary to be referenced.</param>
		/// <param name="gaugeIndex">Index of a gauge which contains required property.</param>
		protected DelayedReference(DelayedReferenceType type, string propertyName, int gaugeIndex):base(gaugeIndex)
		{
			// Goes through the setters, so a null or blank name throws and both values are marked
			// as set.
			PropertyName = propertyName;
			ReferenceType = type;
		}

		/// <summary>
		/// Creates new instance of DelayedReference and intializes its fields.
		/// </summary>
		protected DelayedReference():this(DelayedReferenceType.Gauge, "Value", NullIndex)
		{
		}
		
		#endregion
		
		#region Access To members
		/// <summary>
		/// Initializes this reference with a property descriptor and an element.
		/// </summary>
		/// <param name="descriptor">Descriptor to initialize with.</param>
		/// <param name="element">Element to initialize with.</param>
		protected void Initialize(System.ComponentModel.PropertyDescriptor descriptor, IElement element)
		{
			// "MainValue" on a gauge is redirected to the Value property of its main indicator, so
			// the element must be a Gauge here.
			if (descriptor.Name == "MainValue")
			{
				descriptor = System.ComponentModel.TypeDescriptor.GetProperties(typeof(Indicator))["Value"];
				element = ((Gauge)element).MainIndicator;
			}
			DoInitialize(descriptor, element);
		}
		
		/// <summary>
		/// Performs a concrete initializing logic.
		/// </summary>
		/// <param name="descriptor">Descriptor to initialize with.</param>
		/// <param name="element">Element to initialize with.</param>
		protected virtual void DoInitialize(System.ComponentModel.PropertyDescriptor descriptor, IElement element)
		{
			m_propertyName = descriptor.Name;
			// Order matters if these types are related; the first matching type wins, and an
			// element matching none keeps the previous reference type.
			if (element is Scale)
				m_referenceType = DelayedReferenceType.Scale;
			else
				if (element is Section)
				m_referenceType = DelayedReferenceType.Section;
			else
				if (element is Strip)
				m_referenceType = DelayedReferenceType.Strip;
			else
				if (element is Indicator)
				m_referenceType = DelayedReferenceType.Indicator;
			else
				if (element is BaseGauge)
				m_referenceType = DelayedReferenceType.Gauge;

			// Writes fields directly, bypassing the property manager, so these values are not
			// marked as set and may not be serialized.
			if(element.RelatedGauge.OuterGauge == null)
			{
				m_gaugeIndex = NullIndex;
				return;
			}
			// Position of this element's inner gauge within the outer gauge's InnerGauges; -1 if
			// it is not found.
			m_gaugeIndex = element.RelatedGauge.OuterGauge.InnerGauges.IndexOf(element.RelatedGauge.RelatedInnerGauge);
			
		}
		#endregion
		
		#region IDelayedReference Members
		/// <summary>
		/// Returns a type of this reference.
		/// </summary>
		/// <returns></returns>
		public override DelayedReferenceType GetReferenceType()
		{
			return ReferenceType;
		}

		/// <summary>
		/// Gets or sets the type of a reference.
		/// </summary>
        [System.ComponentModel.DefaultValue(DelayedReferenceType.Gauge)]
		public DelayedReferenceType ReferenceType
		{
			get
			{
				return m_referenceType;
			}
			set
			{
				m_referenceType = Properties.Set<DelayedReferenceType>(value, PropertyIndex.ReferenceType);
			}
		}

		/// <summary>
		/// Gets name of a property.
		/// </summary>
		/// <returns>Name of a property.</returns> 
		public override string  GetPropertyName()
		{
			return PropertyName;
		}

		/// <summary>
		/// Gets or sets string name of a gauge property.
		/// </summary>
		public string PropertyName
		{
			get
			{
				return m_propertyName;
			}
			set
			{
				if (value == null || value.Trim() == String.Empty)
				{
					throw new ArgumentNullException();
				}
				m_propertyName = Properties.Set<string>(value, PropertyIndex.PropertyName);
			}
		}

		/// <summary>
		/// Returns reference property type.
		/// </summary>
		/// <returns>Reference property type.</returns>
		public override Type GetPropertyType()
		{
			// Type is guessed from the name: anything containing "Value" or "Tag" is object,
			// "Text" is string, everything else double. E.g. "MainValue" gives object and
			// "MaxText" string.
			if (PropertyName.IndexOf("Value") >= 0 || PropertyName.IndexOf("Tag") >= 0)
				return typeof(object);
			if (PropertyName.IndexOf("Text") >= 0)
				return typeof(string);
			return typeof(double);
		}

        #endregion

        #region Standard implementation
        private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            // Saves this level, then the base one level deeper at index 0, and merges the set and
            // dirty flags of both.
            Properties.SaveState( savedPropertyManagers, level, index );

            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

            isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
            isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
        }

        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            Properties.RestoreFromState( savedPropertyManagers, level, index );

            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }

        protected override void ResetDirty()
        {
            base.ResetDirty ();
            Properties.ResetDirty();
        }

        protected override void MakeSetDirty()
        {
            base.MakeSetDirty ();
            Properties.MakeSetDirty();
        }

        [CLSCompliant(false)]
        protected override void Save(SysaVo.WinForms.Internal.IPersistWriter writer)
        {
            // Base fields are written before this class's so that Load reads them in the same
            // order.
            base.Save(writer);
			
            Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.ReferenceType))
            {
                writer.WriteEnum( "ReferenceType", (ulong)((int)m_referenceType), typeof(DelayedReferenceType) );
            }
			if (Properties.ShouldSerialize(writer, PropertyIndex.PropertyName))
            {
                writer.Write( "PropertyName", m_propertyName );
            }
        }

        [CLSCompliant(false)]
        protected override void Load(SysaVo.WinForms.Internal.IPersistReader reader)
        {
            base.Load(reader);
			
            Properties.Load(reader);

            SysaVo.WinForms.Internal.PersistableStyle style = reader.Style;

            bool resetMissing = ( style & ( SysaVo.WinForms.Internal.PersistableStyle.Table | SysaVo.WinForms.Internal.PersistableStyle.Style ) ) == 0;
            bool loaded = false;

            if( Properties.ShouldSerialize( reader, PropertyIndex.ReferenceType ) )
            {
                DelayedReferenceType v = (DelayedReferenceType)((int)reader.ReadEnum( "ReferenceType", typeof(DelayedReferenceType), out loaded ));
                if( loaded )
                	m_referenceType = Properties.Set<DelayedReferenceType>( v, PropertyIndex.ReferenceType );
            }
            if( resetMissing && !loaded )
            	ResetReferenceType();

            // Cleared so the PropertyName step does not inherit the ReferenceType result.
            loaded = false;

            if( Properties.ShouldSerialize( reader, PropertyIndex.PropertyName ) )
            {
                string v = null;
                loaded = reader.Read( "PropertyName", ref v );
                if( loaded )
                	m_propertyName = Properties.Set<string>( v, PropertyIndex.PropertyName );
            }
            if( resetMissing && !loaded )
            	ResetPropertyName();
        }

        /// <summary />
        [System.Reflection.Obfuscation( Exclude=true )]
        private bool ShouldSerializeReferenceType()
        {
            return Properties.IsSet( PropertyIndex.ReferenceType );
        }

        /// <summary />
        [System.ComponentModel.EditorBrowsable( System.ComponentModel.EditorBrowsableState.Never )]
        public void ResetReferenceType()
        {
            m_referenceType = Properties.Reset<DelayedReferenceType>( PropertyIndex.ReferenceType, c_defaultType );
        }

        /// <summary />
        [System.Reflection.Obfuscation( Exclude=true )]
        private bool ShouldSerializePropertyName()
        {
            return Properties.IsSet( PropertyIndex.PropertyName );
        }

        /// <summary />
        [System.ComponentModel.EditorBrowsable( System.ComponentModel.EditorBrowsableState.Never )]
        public void ResetPropertyName()
        {
            // Resetting leaves the name null, which the PropertyName setter would reject and
            // GetPropertyType cannot handle.
            m_propertyName = Properties.Reset<string>( PropertyIndex.PropertyName, null );
        }
        #endregion		

		/// <summary>
		/// Type of a reference.
		/// </summary>
		private DelayedReferenceType m_referenceType;
		/// <summary>
		/// Name of a property.
		/// </summary>
		private string m_propertyName;
	}

    /// <summary>
    /// Class represents reference to a property of main object in a section; 
    /// property of a main object in the section is not known during section deserialization;
    /// this class was introduced to solve this problem
    /// </summary>
    public class MainDelayedReference : DelayedReference
    {
        /// <summary>
        /// MainDelayedReference class constructor.
        /// </summary>
        /// <param name="referenceType">Reference type.</param>
        /// <param name="propertyName">Name of a property which value is necessary to be referenced.</param>
        /// <param name="gaugeIndex">Index of a gauge which contains required property.</param>
        public MainDelayedReference(DelayedReferenceType referenceType, string propertyName, int gaugeIndex)
            : base(referenceType, propertyName, gaugeIndex)
        {
        }

        /// <summary>
        /// MainDelayedReference class public constructor.
        /// </summary>
        public MainDelayedReference()
        {
        }

    }
}
