/*
 * Identifies a property on a gauge element by position: a reference type, a gauge index, a scale
 * index, an element index and a property name. An instance is built either from raw indexes or
 * from a live element, in which case DoInitialize works out the scale index and the element's
 * position within its scale. ScaleIndex and Index are tracked by a PropertyManager, and its set
 * and dirty flags drive saving, loading and the nested state save and restore. Each of those
 * overrides handles the base class state as well as these two properties.
 */
using DravoTec.WinForms.Gauge.Primitives;
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using SysaVo.WinForms.Internal;
using System.Reflection;

namespace DravoTec.WinForms.Gauge.Internal
{
	/// <summary>
	/// Describes an element in a Gauge using indexes. This class is to be used in conjunction with the load/save methods.
	/// </summary>
	public class DirectDelayedReference : DelayedReference, IPersistable, IPropertyManagerContainer
	{
		/// <summary>
		/// ScaleIndex and Index go through the property setters, which reject negatives other than
		/// -1 and mark them as set.
		/// </summary>
		public DirectDelayedReference(DelayedReferenceType referenceType, string propertyName, int scaleIndex, int index, int gaugeIndex)
			: base (referenceType, propertyName, gaugeIndex)
		{
			ScaleIndex = scaleIndex;
			Index = index;
		}

		public DirectDelayedReference()
		{}

		#region Public Methods

		public DirectDelayedReference(string propertyName, IElement element)
			: this()
		{
			// The second argument (true) makes TypeDescriptor skip any custom type descriptor on
			// the element. The collection indexer yields null for an unknown name, and that null
			// is passed on to Initialize unchanged.
			PropertyDescriptor descriptor = TypeDescriptor.GetProperties(element, true) [propertyName];
			Initialize(descriptor, element);
		}

		public DirectDelayedReference(PropertyDescriptor property, IElement element)
			: this()
		{
			Initialize(property, element);
		}

		#endregion

		[DefaultValue(-1)]
		public int ScaleIndex
		{
			get
			{
				return m_scaleIndex;
			}
			set
			{
				// -1 is the only negative value allowed and means "no scale". Any other negative
				// throws.
				if (value<0 && value != -1)
				{
					throw new ArgumentOutOfRangeException();
				}

				// Properties.Set returns the value it was given and also marks the property as
				// set. That flag is what ShouldSerializeScaleIndex and Save test.
				m_scaleIndex = Properties.Set(value, PropertyIndex.ScaleIndex);
			}
		}

		[DefaultValue(-1)]
		public int Index
		{
			get
			{
				return m_index;
			}
			set
			{
				if (value < 0 && value != -1)
				{
					throw new ArgumentOutOfRangeException();
				}

				m_index = Properties.Set(value, PropertyIndex.Index);
			}
		}

		#region Private Data

		private int m_scaleIndex = -1;
		private int m_index = -1;

		#endregion

		#region Equals, Hashcode

		[SuppressMessage("Microsoft.Usage", "CA2303")]
		public override int GetHashCode()
		{
            // Each index is shifted by one so that -1 becomes 0, and each part is weighted by a
            // power of ten. For example, a ReferenceType of 2 with GaugeIndex 0, ScaleIndex 1 and
            // Index 3 gives 2000 + 100 + 20 + 4 = 2124. PropertyName is not hashed, so references
            // that differ only by name share a hash.
            return ((int)ReferenceType * 1000) + (GaugeIndex - -1) * 100 + (ScaleIndex - -1) * 10 + (Index - -1);
		}

		/// <summary>
		/// A scale element resolves to its parent scale and a Scale resolves to itself. The result
		/// is that scale's position in its gauge's scale list, or -1 for any other element.
		/// </summary>
		static private int GetScaleIndex(IElement element)
		{
			Scale parentScale = null;
			if (element is IScaleElement)
			{
				IScaleElement scaleElement = (IScaleElement)element;

				parentScale = scaleElement.ParentScale;
			}
			else if (element is Scale)
			{
				parentScale = (Scale)element;
			}
			if (parentScale != null)
			{
				return ((Gauge)parentScale.RelatedGauge).GetScales().IndexOf(parentScale);
			}
			return -1;
		}

		

		protected override void DoInitialize(PropertyDescriptor descriptor, IElement element)
		{
			base.DoInitialize(descriptor, element);

			// The fields are written directly rather than through the setters, so derived indexes
			// are not marked as set in the PropertyManager.
			m_scaleIndex = GetScaleIndex(element);

			// Only sections, stripes and indicators get a position. For any other element m_index
			// stays -1.
			if (element is Section)
			{
				Section section = (Section)element;
				m_index = section.RelatedScale.Sections.IndexOf(section);
			}
			else if (element is Strip)
			{
				Strip strip = (Strip)element;
				m_index = strip.RelatedScale.GetStripes().IndexOf(strip);
			}
			else if (element is Indicator)
			{
				Indicator indicator = (Indicator)element;
				m_index = indicator.RelatedScale.Indicators.IndexOf(indicator);
			}
		}

		[SuppressMessage("Microsoft.Design", "CA1062")]
		public override bool Equals(object obj)
		{
			// A non-DirectDelayedReference argument becomes null through the "as" cast. Because
			// this instance is not null, the comparison then returns false.
			return this == obj as DirectDelayedReference;
		}

		#region Operators

		public static bool operator ==(DirectDelayedReference lhs, DirectDelayedReference rhs)
		{
			// The casts to object make these null checks reference comparisons, which avoids
			// calling this operator again recursively.
			if ((object)lhs == null && (object)rhs == null)
			{
				return true;
			}
			if ((object)lhs == null || (object)rhs == null)
			{
				return false;
			}

			return lhs.ReferenceType == rhs.ReferenceType &&
				lhs.ScaleIndex == rhs.ScaleIndex &&
				lhs.Index == rhs.Index &&
				lhs.GaugeIndex == rhs.GaugeIndex &&
				lhs.PropertyName == rhs.PropertyName;
		}

		public static bool operator !=(DirectDelayedReference lhs, DirectDelayedReference rhs)
		{
			return !(lhs == rhs);
		}

		#endregion

		#endregion

		#region IPropertyManagerContainer Members

		PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This instance's property state is written at the current level and index before the
			// base state, which goes one level deeper at index 0. RestorePropertyManagers reads in
			// the same order, so the two methods must change together.
			Properties.SaveState(savedPropertyManagers, level, index);

			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			// The flags from the base call are OR-ed with this instance's own flags, so the result
			// reports state from both.
			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();

			Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			Properties.MakeSetDirty();
		}

		#region Load / Save

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			bool noCollections = false;
			if (noCollections)
				return;

			Properties.Save(writer);
			IPersistBase p = writer;
			PersistableStyle style = p.Style;
			// A property is written only when the PropertyManager says it should be serialized for
			// this writer. A value that was never set is therefore omitted, and loading falls back
			// to -1.
			if (Properties.ShouldSerialize(writer, PropertyIndex.ScaleIndex))
				writer.Write("ScaleIndex", m_scaleIndex);
			if (Properties.ShouldSerialize(writer, PropertyIndex.Index))
				writer.Write("Index", m_index);
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool noCollections = false;
			if (noCollections)
				return;

			Properties.Load(reader);
			IPersistBase p = reader;
			PersistableStyle style = p.Style;
			// resetToDefault is true when the Reset style flag is absent. In that case any
			// property that is not read back is reset to -1 rather than left as it was.
			bool resetToDefault = (style & PersistableStyle.Reset) == 0;
 
            bool loaded = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.ScaleIndex))
            {
                int value = 0;
                loaded = reader.Read("ScaleIndex", ref value);
                if (loaded)
                    m_scaleIndex = Properties.Set(value, PropertyIndex.ScaleIndex);
            }
            if (resetToDefault && !loaded)
                ResetScaleIndex();
            // The flag is cleared here so that a successful ScaleIndex read cannot stop Index from
            // being reset.
            loaded = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.Index))
            {
                int value = 0;
                loaded = reader.Read("Index", ref value);
                if (loaded)
                    m_index = Properties.Set(value, PropertyIndex.Index);
            }
            if (resetToDefault && !loaded)
                ResetIndex();
		}

		#endregion

		#region PropertyManager

		private static readonly string[] PropertyNames =
		{
			// !!!please leave order of enums and order of properties
			"ScaleIndex",
			"Index",
		};
		/// <summary>
		/// Each constant is a position in PropertyNames: 0 is "ScaleIndex" and 1 is "Index".
		/// </summary>
		static class PropertyIndex
		{
			public const int ScaleIndex = 0;
			public const int Index = 1;
		}
		PropertyManager Properties = new PropertyManager(PropertyNames, new int[]{ });

		[Obfuscation(Exclude=true)]
		bool ShouldSerializeScaleIndex()
		{
			return Properties.IsSet(PropertyIndex.ScaleIndex);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetScaleIndex()
		{
			// Reset returns the default passed to it (-1) and clears the set flag for this
			// property.
			m_scaleIndex = Properties.Reset(PropertyIndex.ScaleIndex, -1);
		}

		[Obfuscation(Exclude=true)]
		bool ShouldSerializeIndex()
		{
			return Properties.IsSet(PropertyIndex.Index);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetIndex()
		{
			m_index = Properties.Reset(PropertyIndex.Index, -1);
		}

		#endregion // PropertyManager
		#endregion // IPropertyManagerContainer members
	}
}
