/*
 * Groups the major, medium and minor tickmarks of one base section with a shared value format, and
 * turns that section's tickmark dents into graphical nodes with formatted labels. The auto major
 * step comes from a calculator that is created on first use and dropped when the gauge is
 * invalidated, so the next request recomputes it. The computation mode carries a changed flag that
 * a reset or an invalidation clears. Property state is saved and restored in the order this set,
 * then the base class, then the four child containers, and saving and loading use the same order.
 */
namespace DravoTec.WinForms.Gauge
{
	using System;
	using System.ComponentModel;
	using System.ComponentModel.Design;

	using SysaVo.WinForms.Internal;


	using DravoTec.WinForms.Gauge.Designer;
	using DravoTec.WinForms.Gauge.Designer.Services;
	using DravoTec.WinForms.Gauge.Labeling;
	using DravoTec.WinForms.Gauge.Primitives;
	using DravoTec.WinForms.Gauge.Tree;
	using DravoTec.WinForms.Gauge.Customization;
	

	[TypeConverter(typeof(Designer.ExpandableElementTypeConverter))]
	public sealed class TickmarkSet : BaseElement, IHasFormat, IGaugeServiceProviderContainer,
		IPropertyManagerContainer
	{
		private const MajorAutoStepComputationMode c_defaultMajorAutoSetComputationMode = MajorAutoStepComputationMode.BestStep;
		
		/// <summary>
		/// Names used by the property manager. Each position must match the constant of the same
		/// name in PropertyIndex.
		/// </summary>
		private static readonly string[] PropertyNames = new string[] {
			"Major",
			"Medium",
			"Minor",
			"Format",
		};
		
		private static class PropertyIndex
		{
			public const int Major = 0x00;
			public const int Medium = 0x01;
			public const int Minor = 0x02;
			public const int Format = 0x03;
		}
		/// <summary>
		/// Tracks the set and dirty state of the four child properties, keyed by the PropertyIndex
		/// constants.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, PropertyIndex.Major, PropertyIndex.Medium, PropertyIndex.Minor, PropertyIndex.Format);

		#region Internal Fields
		/// <summary>
		/// Size of the per-type slot array in TickmarkArray. It matches the three tickmark types
		/// built in the constructor.
		/// </summary>
		internal const int TickmarkCount = 3;

		#endregion

		#region Private Fields
		private Tickmark[] m_tickmarks;
		private ValueFormat m_format;
		
		private DravoTec.WinForms.Gauge.Primitives.BaseSection m_baseSection;
		private MajorAutoStepComputationMode m_majorAutoStepComputationMode;

		/// <summary>
		/// Set only when the mode is assigned a different value. It lets callers tell an explicit
		/// choice from the default.
		/// </summary>
		private bool m_hasMajorAutoStepComputationModeChanged;

		/// <summary>
		/// Created lazily by Calculator and set back to null by
		/// NotifyTickmarkSetThatGaugeInvalidated.
		/// </summary>
		private DravoTec.WinForms.Gauge.Labeling.MajorAutoStepCalculator m_calculator;

		#endregion

		#region Constructors

		internal TickmarkSet (DravoTec.WinForms.Gauge.Primitives.BaseSection baseSection)
		{
			m_baseSection = baseSection;
			// Starts with the default BestStep mode and a cleared changed flag.
			ResetMajorAutoStepComputationMode();

			m_format = new ValueFormat(this);

			TickmarkType[] defaultTickmarks = new TickmarkType[] { 
				TickmarkType.Major,
				TickmarkType.Medium,
				TickmarkType.Minor
			};

			// Each tickmark is stored at its type's integer value. The Major, Medium and Minor
			// getters read slots 0, 1 and 2, so those must be the values of the matching
			// TickmarkType members.
			m_tickmarks = new Tickmark[defaultTickmarks.Length];
			foreach (TickmarkType tickmarkType in defaultTickmarks)
			{
				m_tickmarks[(int)tickmarkType] = new Tickmark(tickmarkType, baseSection);
			}
		}

		#endregion

		#region Internal Methods

		internal Tickmark[] Tickmarks
		{
			get { return m_tickmarks; }
		}

		internal override BaseGauge RelatedGauge
		{
			get
			{
				if (m_baseSection == null)
					return null;

				return m_baseSection.RelatedGauge;
			}
		}

		/// <summary>
		/// Walks Major, Medium, then Minor and returns the first visible one. Returns null when
		/// none is visible.
		/// </summary>
		internal Tickmark GetHighestPriorityVisibleTickmark()
		{
			Tickmark result = null;

			foreach (Tickmark tickmark in this.GetTickmarksStartingWithHighPriorities())
				if (tickmark.Visible)
				{
					result = tickmark;
					break;
				}

			return result;
		}

		internal Tickmark[] GetTickmarksStartingWithHighPriorities()
		{
			return new Tickmark[] { Major, Medium, Minor };
		}

		internal Tickmark[] GetTickmarksStartingWithLowPriorities()
		{
			return new Tickmark[] { Minor, Medium, Major };
		}

		/// <summary>
		/// Compares the right operand's type value with the left's, which reverses the natural
		/// order. For lhs value 0 and rhs value 2, 2.CompareTo(0) gives 1, so a sort with this
		/// comparison places the larger type value first.
		/// </summary>
		internal static int HighestPriority(Tickmark lhs, Tickmark rhs)
		{
			int lhsValue = Convert.ToInt32(lhs.Type);
			int rhsValue = Convert.ToInt32(rhs.Type);
			return rhsValue.CompareTo(lhsValue);
		}

		#endregion

		#region Internal Class

		/// <summary>
		/// Holds one object per tickmark type, indexed either by a Tickmark's Type or by a
		/// TickmarkType directly. Slots start as null.
		/// </summary>
		internal class TickmarkArray
		{
			object[] m_entries;

			public TickmarkArray()
			{
				m_entries = new object[TickmarkSet.TickmarkCount];
			}

			public object this[Tickmark tickmark]
			{
				get
				{
					return m_entries[(int)tickmark.Type];
				}
				set
				{
					m_entries[(int)tickmark.Type] = value;
				}
			}

			public object this[TickmarkType tickmarkType]
			{
				get
				{
					return m_entries[(int)tickmarkType];
				}
				set
				{
					m_entries[(int)tickmarkType] = value;
				}
			}
		}

		#endregion

		#region Internal Methods

		internal Tickmark GetTickmark(TickmarkType type)
		{
			return m_tickmarks[(int)type];
		}
		
		/// <summary>
		/// Creates one category node per tickmark type under RootNode, with a child node and marker
		/// leaf for each dent of this section. Category nodes are appended in the order their type
		/// is first met among the dents.
		/// </summary>
		internal void CreateTickmarks(UpdateEventArgs e, TickmarkDentSet dents)
		{
			TickmarkSet.TickmarkArray tickmarkArrayNode = new TickmarkArray();

			foreach (TickmarkDent dent in dents)
			{
				// Compares references, so dents from other sections sharing the same dent set are
				// skipped.
				if ((object)dent.Tickmark.RelatedBaseSection != (object)m_baseSection)
					continue;

				Tickmark tickmark = dent.Tickmark;
				// Stays null when the label is hidden. Otherwise a custom label for the exact
				// value wins, and the format is the fallback.
				string labelValue = null;
				if (tickmark.Label.Visible)
				{
					labelValue = m_baseSection.RelatedScale.CustomLabels[dent.Value];
					if (labelValue == null)
						labelValue = Format.FormatValue(dent.Value);
				}

				GraphicalNode tickmarkNode = new GraphicalNode();

				// The first dent of a type creates that type's category node and attaches it to
				// the root. Later dents of the same type reuse it.
				if (tickmarkArrayNode[dent.Tickmark] == null)
				{
					GraphicalNode tickmarkCategoryNode = new GraphicalNode();
					tickmarkArrayNode[dent.Tickmark] = tickmarkCategoryNode;
					RootNode.Items.Add(tickmarkCategoryNode);
				}

				((GraphicalNode)tickmarkArrayNode[dent.Tickmark]).Items.Add(tickmarkNode);

				// The builder receives the dent's own node, its label text, a fresh leaf from the
				// dent and its value, then adds the marker for this update.
				MarkerBuilder leaf = new MarkerBuilder(new MarkerBuilderParameters(tickmarkNode, labelValue, dent.CreateLeaf(), dent.Value));
				leaf.AddMarkerLeaf(dent, e);
			}
		}

		#endregion

		#region Public Members

		/// <summary>
		/// Major tickmark.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexDescription("TickmarkSet.Major")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Tickmark Major
		{
			get
			{
				return m_tickmarks[0];
			}
		}

		/// <summary>
		/// Medium tickmark.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexDescription("TickmarkSet.Medium")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Tickmark Medium
		{
			get
			{
				return m_tickmarks[1];
			}
		}

		/// <summary>
		/// Minor tickmark.
		/// </summary>
		[NotifyParentProperty(true)]
		[EldevexDescription("TickmarkSet.Minor")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public Tickmark Minor
		{
			get
			{
				return m_tickmarks[2];
			}
		}

		[EldevexCategory(EldevexCategoryType.Behavior)]
		[NotifyParentProperty(true)]
		[EldevexDescription("TickmarkSet.Format")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ValueFormat Format
		{
			get
			{
				return m_format;
			}
		}

		/// <summary>
		/// Points to the related scale's tickmark set only when this section is a Section and a
		/// scale exists. Otherwise it returns null.
		/// </summary>
		IHasFormat IHasFormat.FormatLink
		{
			get
			{
				if (m_baseSection != null &&
					m_baseSection.RelatedScale != null &&
					m_baseSection is Section)
				{
					return m_baseSection.RelatedScale.Tickmarks;
				}
				return null;
			}
		}

		BaseSection IHasFormat.RelatedBaseSection
		{
			get
			{
				return m_baseSection;
			}
		}

		internal override IViewable ViewableLink
		{
			get
			{
				// RelatedScale is not checked for null here, unlike FormatLink.
				if (m_baseSection is Section)
					return m_baseSection.RelatedScale.Tickmarks;

				return null;
			}
		}

		internal override IColorable ColorableLink
		{
			get
			{
				return this.ViewableLink as IColorable;
			}
		}

		internal override PaletteMappingTarget PaletteTarget
		{
			get { return PaletteMappingTarget.NotDefined; }
		}

		#endregion


		#region Private Properties

		/// <summary>
		/// Builds the calculator for this base section on first access and keeps it until
		/// invalidation clears the field.
		/// </summary>
		private MajorAutoStepCalculator Calculator
		{
			get
			{
				if ( m_calculator == null )
					m_calculator = new MajorAutoStepCalculator(m_baseSection);
				return m_calculator;
			}
		}

		#endregion

		#region General Properties

		internal bool AreBestAndSecondToBestMajorStepEqual
		{
			get
			{
				return Calculator.AreBestAndBiggerStepToBestEqual;
			}
		}

		internal bool IsStepRemainderAwayFromZero
		{
			// Evaluated with the current computation mode on every read.
			get { return Calculator.IsStepRemainderAwayFromZero(MajorAutoStepComputation); }
		}

		#endregion General Properties

		#region

		/// <summary>
		/// This function returns the best computed step to be used for the Major tickmark for the current section when in auto mode.
		/// The function is computed on demand for performance reason.
		/// </summary>
		public double ComputeOptimumMajorTickmarkStep()
		{
			// Asks the calculator for the step under the current mode. The calculator persists
			// between calls until NotifyTickmarkSetThatGaugeInvalidated discards it.
			return Calculator.GetStep(MajorAutoStepComputation);
		}

		#endregion


		internal MajorAutoStepComputationMode MajorAutoStepComputation
		{
			get
			{
				return m_majorAutoStepComputationMode;
			}
			set
			{
				// Assigning the current value leaves the changed flag as it was.
				if (m_majorAutoStepComputationMode != value)
				{
					m_majorAutoStepComputationMode = value;
					m_hasMajorAutoStepComputationModeChanged = true;
				}
			}
		}

		/// <summary>
		/// Also used by the constructor, so a new set starts at BestStep with the flag cleared.
		/// </summary>
		internal void ResetMajorAutoStepComputationMode()
		{
			m_majorAutoStepComputationMode = c_defaultMajorAutoSetComputationMode;
			m_hasMajorAutoStepComputationModeChanged = false;
		}

		internal bool HasMajorAutoStepComputationModeChanged
		{
			get
			{
				return m_hasMajorAutoStepComputationModeChanged;
			}
			set
			{
				m_hasMajorAutoStepComputationModeChanged = value;
			}
		}

		internal void NotifyTickmarkSetThatGaugeInvalidated()
		{
			// So that hasMajorAutoStepComputationModeChanged == false, and a new auto
			// computation can occure if needed. This allows preserving value only when 
			// invalidation occures in Designer but not when values are modified 
			// through the designer
			m_majorAutoStepComputationMode = MajorAutoStepComputationMode.BestStep;
			m_hasMajorAutoStepComputationModeChanged = false;
			// Dropping the calculator makes the next Calculator access build a new one from the
			// section's current state.
			m_calculator = null;
		}

		#region Serialization (supported in resource file)

		#region IPropertyManagerContainer

		/// <summary>
		/// The order Major, Medium, Minor, Format determines the order of nested save, restore and
		/// dirty operations.
		/// </summary>
		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection(4);
			containers.Add(m_tickmarks[0], PropertyIndex.Major);
			containers.Add(m_tickmarks[1], PropertyIndex.Medium);
			containers.Add(m_tickmarks[2], PropertyIndex.Minor);
			containers.Add(m_format, PropertyIndex.Format);
			return containers;
		}

		[System.CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This set's own state goes at the given level and index. The base class uses the next
			// level at index 0, and the children follow from index 1.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[System.CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
			// Mirrors ResolveNestedProperties step for step, so the reader consumes entries in the
			// order the writer produced them.
			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			// Clears the base state first, then each child container.
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}

		#endregion

		[System.CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			bool alreadyClosed = false;
			if (alreadyClosed)
				return;

			// The property manager is written before the named objects, and Load reads it before
			// checking ShouldSerialize for each entry.
			Properties.Save(writer);
			PersistableStyle style = writer.Style;
			// Writes each child under a fixed name. Load looks these names up, so renaming one
			// here breaks reading saved data.
			writer.WriteObject("Major", m_tickmarks[0], typeof(Tickmark));
			writer.WriteObject("Medium", m_tickmarks[1], typeof(Tickmark));
			writer.WriteObject("Minor", m_tickmarks[2], typeof(Tickmark));
			writer.WriteObject("Format", m_format, typeof(ValueFormat));
		}

		[System.CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool alreadyClosed = false;
			if (alreadyClosed)
				return;

			Properties.Load(reader);
			PersistableStyle style;
			style = reader.Style;
			bool read = false;

			// An entry is read only if it was marked for serialization.
			if (Properties.ShouldSerialize(reader, PropertyIndex.Major))
			{
				// Passes the current tickmark to the reader. The slot is replaced only when the
				// reader reports that it read a value, otherwise the constructor-built tickmark
				// stays.
				Tickmark tmpMajor = (Tickmark)reader.ReadObject("Major", m_tickmarks[0], typeof(DravoTec.WinForms.Gauge.Tickmark), out read);
				if (read)
				{
					m_tickmarks[0] = tmpMajor;
				}
			}
			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Medium))
			{
				Tickmark tmpMedium = (Tickmark)reader.ReadObject("Medium", m_tickmarks[1], typeof(DravoTec.WinForms.Gauge.Tickmark), out read);
				if (read)
				{
					m_tickmarks[1] = tmpMedium;
				}
			}
			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Minor))
			{
				Tickmark tmpMinor = (Tickmark)reader.ReadObject("Minor", m_tickmarks[2], typeof(DravoTec.WinForms.Gauge.Tickmark), out read);
				if (read)
				{
					m_tickmarks[2] = tmpMinor;
				}
			}
			read = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Format))
			{
				// Same pattern as the tickmarks: the existing format is kept unless the reader
				// reports that an entry was read.
				ValueFormat tmpFormat = (ValueFormat)reader.ReadObject("Format", m_format, typeof(ValueFormat), out read);
				if (read)
				{
					m_format = tmpFormat;
				}
			}
		}
		#endregion
	}
}
