/*
 * Abstract gauge range that adds a tickmark set and a bar node under the range's root node and
 * lays out tickmarks along its value interval. UpdateTickmarkHash and
 * AddClosedTickmarksIfNecessary push TickmarkDent entries into a caller-supplied hash, while
 * ResetTickmarks clears the tickmark nodes and the closed flags that MakeMinClose and MakeMaxClose
 * set. The MaxAlwaysDisplayed and MinAlwaysDisplayed flags force tickmarks at the section ends and
 * make those ends report as closed. Their values pass through a property manager whose per-slot
 * state drives designer serialization, reset, Save and Load.
 */
using System;
using System.Collections.Generic;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Tree;
using System.Drawing;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge.Primitives
{
    [System.ComponentModel.TypeConverter(typeof(BaseSectionTypeConverter))]
	public abstract class BaseSection : Range, IPropertyManagerContainer
	{
		/// <summary>
		/// Slot indexes used with this manager follow PropertyIndex: 0 Tickmarks, 1
		/// MaxAlwaysDisplayed, 2 MinAlwaysDisplayed.
		/// </summary>
		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(PropertyNames, new int[1]);

		private static class PropertyIndex
		{
			public const int Tickmarks = 0;

			public const int MaxAlwaysDisplayed = 1;

			public const int MinAlwaysDisplayed = 2;
		}

		private static readonly string[] PropertyNames = new string[]
		{
			"Tickmarks",
			"MaxAlwaysDisplayed",
			"MinAlwaysDisplayed"
		};

		private const bool s_defaultMaxAlwaysDisplayed = false;

		private const bool s_defaultMinAlwaysDisplayed = false;

		private bool m_minAlwaysDisplayed;

		private bool m_maxAlwaysDisplayed;

		private TickmarkSet m_tickmarks;

		private readonly GraphicalNode m_barNode;

		/// <summary>
		/// The bar node is added to the root before the tickmark root, so it precedes the tickmarks
		/// among the root's children.
		/// </summary>
		internal BaseSection(double min, double max, Color color) : base(min, max, color)
		{
			this.m_minAlwaysDisplayed = false;
			this.m_maxAlwaysDisplayed = false;
			this.m_barNode = new GraphicalNode();
			this.m_barNode.MarkForBeingUpdatedOnlyOnce();
			base.RootNode.Items.Add(this.m_barNode);
			this.m_tickmarks = new TickmarkSet(this);
			base.RootNode.Items.Add(this.m_tickmarks.RootNode);
		}

		[EldevexCategory(EldevexCategoryType.Tickmarks)]
		[System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)]
		[System.ComponentModel.NotifyParentProperty(true)]
		[EldevexDescription("BaseSection.Tickmarks")]
		public TickmarkSet Tickmarks
		{
			get
			{
				return this.m_tickmarks;
			}
		}

		internal GraphicalNode BarNode
		{
			get
			{
				return this.m_barNode;
			}
		}

		/// <summary>
		/// The tickmark set's box set is the one returned, extended in place with the bar's boxes.
		/// </summary>
		internal LeafBoundingBoxSet ComputeTickmarkAndBarBoundingBoxes(UpdateEventArgs e)
		{
			LeafBoundingBoxSet leafBoundingBoxSet = e.ComputeBoundingBox(this.Tickmarks.RootNode);
			LeafBoundingBoxSet leafBoundingBoxSet2 = e.ComputeBoundingBox(this.m_barNode);
			leafBoundingBoxSet.AddRange(leafBoundingBoxSet2);
			return leafBoundingBoxSet;
		}

		[System.ComponentModel.DefaultValue(false)]
		[EldevexDescription("BaseSection.MaxAlwaysDisplayed")]
		[System.ComponentModel.NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		public bool MaxAlwaysDisplayed
		{
			get
			{
				return this.m_maxAlwaysDisplayed;
			}
			set
			{
				// The value goes through the manager's MaxAlwaysDisplayed slot, which IsSet later
				// reads for ShouldSerializeMaxAlwaysDisplayed, and the gauge is invalidated to
				// redraw.
				this.m_maxAlwaysDisplayed = Properties.Set<bool >(value, PropertyIndex.MaxAlwaysDisplayed);
				this.InvalidateGauge();
			}
		}

		[System.ComponentModel.NotifyParentProperty(true)]
		[System.ComponentModel.DefaultValue(false)]
		[EldevexDescription("BaseSection.MinAlwaysDisplayed")]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		public bool MinAlwaysDisplayed
		{
			get
			{
				return this.m_minAlwaysDisplayed;
			}
			set
			{
				this.m_minAlwaysDisplayed = Properties.Set<bool >(value, PropertyIndex.MinAlwaysDisplayed);
				this.InvalidateGauge();
			}
		}

		internal override bool IsMinValueClose
		{
			get
			{
				// With Min <= Max the min flag closes the min end; with a reversed range such as
				// Min=10, Max=0 the max flag closes it instead, and with Min == Max either flag
				// does. Otherwise the result is whatever MakeMinClose set since the last
				// ResetClose.
				if ((this.Min <= this.Max && this.MinAlwaysDisplayed) || (this.Min >= this.Max && this.MaxAlwaysDisplayed))
				{
					return true;
				}
				return this.m_isMinClose;
			}
		}

		private bool m_isMinClose;

		internal void MakeMinClose()
		{
			this.m_isMinClose = true;
		}

		internal override bool IsMaxValueClose
		{
			get
			{
				// Mirrors IsMinValueClose with the roles of the two flags swapped for reversed
				// ranges.
				if ((this.Min <= this.Max && this.MaxAlwaysDisplayed) || (this.Min >= this.Max && this.MinAlwaysDisplayed))
				{
					return true;
				}
				return this.m_isMaxClose;
			}
		}

		private bool m_isMaxClose;

		internal void MakeMaxClose()
		{
			this.m_isMaxClose = true;
		}

		internal void ResetClose()
		{
			this.m_isMinClose = (this.m_isMaxClose = false);
		}

		private void Repaint()
		{
			this.InvalidateGauge();
		}

		internal void AddClosedTickmarksIfNecessary(ITickmarkHash hashAccessor)
		{
			// This tickmark supplies the style of the forced end tickmarks; with no visible
			// tickmark nothing is added.
			Tickmark highestPriorityVisibleTickmark = this.Tickmarks.GetHighestPriorityVisibleTickmark();
			if (highestPriorityVisibleTickmark == null)
			{
				return;
			}
			// Maps the flags onto the low and high value ends: for Min=80, Max=20 the low end uses
			// MaxAlwaysDisplayed. When Min == Max both ends use MaxAlwaysDisplayed.
			bool minValueAlwaysDisplayed = (this.Min < this.Max) ? this.MinAlwaysDisplayed : this.MaxAlwaysDisplayed;
			bool maxValueAlwaysDisplayed = (this.Min > this.Max) ? this.MinAlwaysDisplayed : this.MaxAlwaysDisplayed;
			// An end tickmark is added only if that end lies within the related scale's value
			// range.
			if (minValueAlwaysDisplayed && this.MinValue >= this.RelatedScale.MinValue)
			{
				TickmarkDent tickmarkDent = new TickmarkDent(highestPriorityVisibleTickmark, this.MinValue);
				hashAccessor.AddRequiredTickmark(tickmarkDent);
			}
			if (maxValueAlwaysDisplayed && this.MaxValue <= this.RelatedScale.MaxValue)
			{
				TickmarkDent tickmarkDent = new TickmarkDent(highestPriorityVisibleTickmark, this.MaxValue);
				hashAccessor.AddRequiredTickmark(tickmarkDent);
			}
		}

		internal void UpdateTickmarkHash(RangeInterval interval, Tickmark tickmark, bool closeForRoundedInterval, ITickmarkHash hashAccessor)
		{
			double appliedStep = tickmark.AppliedStep;
			// A zero step cannot advance the value, and hidden tickmarks contribute nothing.
			if (appliedStep == 0.0 || !tickmark.Visible)
			{
				return;
			}
			bool fromMinToMax = this.RelatedScale.IsFromMinToMax;
			float coordinateStart;
			float displayCoordinateStep;
			double startValue;
			if (fromMinToMax)
			{
				coordinateStart = this.RelatedScale.GetCoordinate(interval.MinValue);
				displayCoordinateStep = this.RelatedScale.GetCoordinate(this.RelatedScale.MinValue) - this.RelatedScale.GetCoordinate(this.RelatedScale.MinValue + appliedStep);
				startValue = interval.MinValue;
			}
			else
			{
				// In the reverse direction, placement starts at the interval's maximum and walks
				// downward.
				coordinateStart = this.RelatedScale.GetCoordinate(interval.MaxValue);
				displayCoordinateStep = this.RelatedScale.GetCoordinate(this.RelatedScale.MaxValue) - this.RelatedScale.GetCoordinate(this.RelatedScale.MaxValue - appliedStep);
				startValue = interval.MaxValue;
			}
			int stepCount = 1;
			double tickmarkValue = startValue;
			while (true)
			{
				if (fromMinToMax)
				{
					// For interval [0,10] with step 3, the values are 0, 3, 6 and 9; the next
					// value, 12, exceeds 10 and ends the loop.
					if (tickmarkValue - startValue > interval.MaxValue - startValue)
					{
						break;
					}
				}
				else if (tickmarkValue - interval.MinValue < 0.0)
				{
					break;
				}
				// A step that maps to no pixel distance would stack tickmarks on one spot, so
				// nothing is added.
				if (displayCoordinateStep == 0f)
				{
					break;
				}
				TickmarkDent tickmarkDent = new TickmarkDent(tickmark, tickmarkValue, coordinateStart);
				hashAccessor.AddTickmark(tickmarkDent);
				if (fromMinToMax)
				{
					// Each value is computed from startValue times the count rather than by
					// repeated addition, so rounding error does not accumulate over many steps.
					tickmarkValue = startValue + appliedStep * stepCount;
				}
				else
				{
					tickmarkValue = startValue - appliedStep * stepCount;
				}
				coordinateStart -= displayCoordinateStep;
				stepCount++;
			}
		}

		/// <summary>
		/// Empties the tickmark nodes and clears both closed flags, then returns the set for the
		/// caller to refill.
		/// </summary>
		internal TickmarkSet ResetTickmarks()
		{
			this.Tickmarks.RootNode.Items.Clear();
			this.ResetClose();
			return this.Tickmarks;
		}

		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			// The bar node is rebuilt on every update, so a hidden section leaves it empty.
			this.m_barNode.Items.Clear();
            if (!this.Visible)
            {
                return;
            }
			if (this.Support.Visible)
			{
				// Support must be a BaseSectionBar here; any other type makes the cast throw.
				RangeLeaf rangeLeaf = new RangeLeaf((BaseSectionBar)this.Support, ((BaseSectionBar)this.Support).Adapter, this.RelatedScale);
				this.m_barNode.Items.Add(rangeLeaf);
			}
		}

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			// The tickmark set is the only nested container, at slot 0.
			PropertyManager.ContainerCollection containerCollection = new PropertyManager.ContainerCollection(1);
			containerCollection.Add(this.m_tickmarks, 0);
			return containerCollection;
		}

		[System.CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Own state is written at this level, the base at level+1 index 0, and the tickmark
			// container at level+1 index 1. RestorePropertyManagers reads in the same order, so
			// the two must stay in step.
			this.Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[System.CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			// Clears the dirty state of the base class and of the nested tickmark container.
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}

		[System.CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// The tickmark set is written unconditionally, while each flag is written only when
			// the manager says it should be serialized.
			base.Save(writer);
			this.Properties.Save(writer);
			PersistableStyle persistStyle = writer.Style;
			writer.WriteObject("Tickmarks", this.m_tickmarks, typeof(TickmarkSet));
			if (Properties.ShouldSerialize(writer, PropertyIndex.MaxAlwaysDisplayed))
			{
				writer.Write("MaxAlwaysDisplayed", this.m_maxAlwaysDisplayed);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.MinAlwaysDisplayed))
			{
				writer.Write("MinAlwaysDisplayed", this.m_minAlwaysDisplayed);
			}
		}

		[System.CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			this.Properties.Load(reader);
			PersistableStyle persistStyle = reader.Style;
			// True when the reader style lacks the LegacyDesigner flag; in that case a flag
			// missing from the stream is reset to false rather than kept.
			bool resetMembersDefaultsIfObseleteOrNotArchived = (reader.Style & PersistableStyle.LegacyDesigner) == PersistableStyle.Default;
			bool loaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Tickmarks))
			{
				TickmarkSet tickmarkSet = (TickmarkSet)reader.ReadObject("Tickmarks", this.m_tickmarks, typeof(TickmarkSet), out loaded);
				// If nothing was read, the existing tickmark set stays in place.
				if (loaded)
				{
					this.m_tickmarks = tickmarkSet;
				}
			}
			loaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.MaxAlwaysDisplayed))
			{
				bool value = false;
				loaded = reader.Read("MaxAlwaysDisplayed", ref value);
				if (loaded)
				{
					this.m_maxAlwaysDisplayed = Properties.Set<bool >(value, PropertyIndex.MaxAlwaysDisplayed);
				}
			}
			// Here loaded is false either because the slot was skipped or because the read failed.
			if (resetMembersDefaultsIfObseleteOrNotArchived && !loaded)
			{
				this.ResetMaxAlwaysDisplayed();
			}
			loaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.MinAlwaysDisplayed))
			{
				bool value = false;
				loaded = reader.Read("MinAlwaysDisplayed", ref value);
				if (loaded)
				{
					this.m_minAlwaysDisplayed = Properties.Set<bool >(value, PropertyIndex.MinAlwaysDisplayed);
				}
			}
			if (resetMembersDefaultsIfObseleteOrNotArchived && !loaded)
			{
				this.ResetMinAlwaysDisplayed();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeMaxAlwaysDisplayed()
		{
			// The designer serializes the flag only when its manager slot is marked as set.
			return Properties.IsSet(PropertyIndex.MaxAlwaysDisplayed);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetMaxAlwaysDisplayed()
		{
			// Resetting stores false through the manager's slot and redraws via Repaint.
			this.m_maxAlwaysDisplayed = Properties.Reset<bool >(PropertyIndex.MaxAlwaysDisplayed, false);
			Repaint();
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeMinAlwaysDisplayed()
		{
			return Properties.IsSet(PropertyIndex.MinAlwaysDisplayed);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetMinAlwaysDisplayed()
		{
			// Same reset as ResetMaxAlwaysDisplayed, for the MinAlwaysDisplayed slot.
			this.m_minAlwaysDisplayed = Properties.Reset<bool >(PropertyIndex.MinAlwaysDisplayed, false);
			Repaint();
		}
	}
}
