/*
 * A colored value range on a scale, whose color support is its own SectionBar; the constructor
 * creates that bar and Support returns it. The section learns its scale only through
 * IScaleElement.ParentScale, and its gauge and palette target are both derived from that link. For
 * persistence it tracks one property, Bar, through a PropertyManager. Each save, restore and
 * dirty-flag override runs the base class step and adds this class's state, with the base working
 * one nesting level deeper.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;

using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Designer;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	#region Section

	/// <summary>
	/// Manages sections (colored ranges) within a scale for <see cref="RadialScale"/> and elements within a bar.
	/// </summary>
	public sealed class Section :
 		BaseSection,
		IScaleElement,
		// <implements interface="DravoTec.WinForms.Gauge.Primitives.IViewable"/>
		 IViewable,
		IPropertyManagerContainer
	{
		/// <summary>
		/// Default constructor.
		/// </summary>
		public Section()
			: this(0, 100)
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="min">Minimum value.</param>
		/// <param name="max">Maximum value.</param>
		public Section(double min, double max)
			: this(min, max, Color.Empty)
		{
		}

		/// <summary>
		/// Tracks the single property listed in PropertyNames, Bar at PropertyIndex.Bar = 0.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[1]);

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="min">Minimum value.</param>
		/// <param name="max">Maximum value.</param>
		/// <param name="color">Applied color.</param>
		public Section(double min, double max, Color color)
			: base(min, max, color)
		{
			// Created after the base constructor returns. Support returns Bar, so the section has
			// no color source until this line runs.
			m_bar = new DravoTec.WinForms.Gauge.SectionBar(this);
		}

		internal override BaseGauge RelatedGauge
		{
			get
			{
				// A section with no parent scale has no gauge.
				if (RelatedScale != null)
				{
					return RelatedScale.RelatedGauge;
				}
				else
				{
					return null;
				}
			}
		}

		/// <summary>
		/// The palette index is the section's position in its scale's Sections. For example, the
		/// third section gets 2, and a detached section gets -1.
		/// </summary>
		private int GetIndexSectionPalette()
		{
			if (RelatedScale != null)
				return RelatedScale.Sections.IndexOf(this);

			return -1;
		}

		/// <summary>
		/// Recomputed on every read, so reordering or removing sections changes which palette entry
		/// a section uses.
		/// </summary>
		internal override PaletteMappingTarget PaletteTarget => PaletteProvider.GetRangePaletteTarget(GetIndexSectionPalette());

		internal override Scale RelatedScale
		{
			get
			{
				// ParentScale is an explicit interface member, so it is only reachable through a
				// cast to IScaleElement.
				return (this as IScaleElement).ParentScale;
			}
		}

		SectionBar m_bar;

		/// <summary>
		/// Gets the properties of the bar.
		/// </summary>
		/// <image src="~/widgets/Gauge/Section/Bar.gif"/>
		[System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		public SectionBar Bar => m_bar;


		#region BaseSection class

		internal override IColorable Support => Bar;

		#endregion

		#region filling implementation of IScaleElement

		Scale m_relatedScale;
		/// <summary>
		/// Plain storage with no checks. Setting null detaches the section, so RelatedScale and
		/// RelatedGauge become null and the palette index becomes -1.
		/// </summary>
		Scale IScaleElement.ParentScale
		{
			get
			{
				return m_relatedScale;
			}
			set
			{
				m_relatedScale = value;
			}
		}

		#endregion

		#region Serialization

		static class PropertyIndex
		{
			public const int Bar = 0;
		}

		static readonly string[] PropertyNames = new string[] { "Bar" };

		#region IPropertyManagerContainer

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		#endregion

		[System.CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This level's state is written before the base writes at level + 1, index 0.
			// RestorePropertyManagers reads back in the same order, so both must change together.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			// OR-ing keeps any set or dirty flag already reported by the base class.
			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}

		[System.CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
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


		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);

			Properties.Save(writer);

			var style = writer.Style;
			// The bar is written whether or not it was set. Load only reads it when the
			// PropertyManager says it should be serialized.
			writer.WriteObject("Bar", m_bar, typeof(SectionBar));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);

			var style = reader.Style;

			bool functionResult = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Bar))
			{
				// The current bar is passed in as the existing object. It is replaced only when
				// the read succeeds, so a missing entry keeps the bar built by the constructor.
				SectionBar temp_Bar = (SectionBar)reader.ReadObject("Bar", m_bar, typeof(SectionBar), out functionResult);
				if (functionResult)
					m_bar = temp_Bar;
			}
		}
		#endregion
	}
	#endregion
}
