/*
 * Holds the border thickness of a range's bar as a fraction and turns it into a drawing height
 * through the gauge that owns the range's scale. Setting or resetting the value invalidates the
 * gauge, and a property manager records whether it was set, which drives both designer
 * serialization and Save/Load. Save and Load handle the base class's members first, then the
 * manager, then Thickness. ResolveNestedProperties and RestorePropertyManagers must keep the same
 * order: this manager at the given level and index, then the base at the next level.
 */
using System;
using DravoTec.WinForms.Gauge.Designer.Services;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Tree;
using System.Drawing.Design;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Customization;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// Border thickness of a range's bar, held as a fraction; the default 0.005 matches the lower
    /// limit of the Percentage attribute.
    /// </summary>
    [System.ComponentModel.TypeConverter(typeof(ExpandableElementTypeConverter))]
	public sealed class BarBorder : BaseColorable, IViewable, IPersistable, IHasTickness, IPropertyManagerContainer
	{
		/// <summary>
		/// Tracks set and dirty state per slot, indexed through PropertyIndex.
		/// </summary>
		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(PropertyNames, new int[0]);

		private static class PropertyIndex
		{
			public const int Thickness = 0;
		}

		/// <summary>
		/// Must stay in the same order as PropertyIndex; Thickness is slot 0.
		/// </summary>
		private static readonly string[] PropertyNames = new string[]
		{
			"Thickness"
		};

		/// <summary>
		/// Shared by the constructor, the DefaultValue attribute and ResetThickness, so they stay
		/// in step.
		/// </summary>
		private const float s_defaultTickness = 0.005f;

		private float m_thickness;

		/// <summary>
		/// Only link to a gauge: RelatedGauge goes through its scale.
		/// </summary>
		private readonly IRange m_range;

		private readonly PaletteMappingTarget m_paletteTarget;

		/// <summary>
		/// The default is assigned straight to the field, bypassing the manager, so Thickness is
		/// not yet marked as set.
		/// </summary>
		internal BarBorder(IRange range, PaletteMappingTarget paletteTarget)
		{
			this.m_range = range;
			this.m_paletteTarget = paletteTarget;
			this.m_thickness = s_defaultTickness;
		}

		internal override BaseGauge RelatedGauge
		{
			get
			{
				// Yields null when the range is not attached to a scale; AppliedThickness needs a
				// gauge and so needs an attached range.
				if (this.m_range.RelatedScale == null)
				{
					return null;
				}
				return this.m_range.RelatedScale.RelatedGauge;
			}
		}

		internal override PaletteMappingTarget PaletteTarget
		{
			get
			{
				return this.m_paletteTarget;
			}
		}

		[System.ComponentModel.DefaultValue(s_defaultTickness)]
		[EldevexDescription("BarBorder.Thickness")]
		[System.ComponentModel.NotifyParentProperty(true)]
		[System.ComponentModel.Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[Percentage(0.005f, 0.03f, 3)]
		public float Thickness
		{
			get
			{
				return this.m_thickness;
			}
			set
			{
				// Zero and negatives are refused; the value is neither stored nor marked as set.
				if (value <= 0f)
				{
					throw new ArgumentOutOfRangeException("Width should be greater than zero.");
				}
				// Set hands back the value that is stored, so the field and the manager stay in
				// step; the gauge is then invalidated.
				this.m_thickness = Properties.Set<float >(value, PropertyIndex.Thickness);
				this.InvalidateGauge();
			}
		}

		internal float AppliedThickness
		{
			get
			{
				// Converts the fractional thickness to a system height via the gauge's rendering
				// system.
				return this.RelatedGauge.RenderingSystem.ToSystemHeight((float)this.Thickness);
			}
		}

		private void Repaint()
		{
			this.InvalidateGauge();
		}

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[System.CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			this.Properties.SaveState(savedPropertyManagers, level, index);
			// The base's state is written one level deeper, at index 0, matching
			// RestorePropertyManagers.
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
			// Only a single property sits here, so the base flags are combined with this
			// manager's.
			isAnyPropertySet |= this.Properties.IsAnySet;
			isAnyPropertyDirty |= this.Properties.IsAnyDirty;
		}

		[System.CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.Properties.RestoreFromState(savedPropertyManagers, level, index);
			// Restore mirrors ResolveNestedProperties: own state first, then the base at level +
			// 1.
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			this.Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			this.Properties.MakeSetDirty();
		}

		[System.CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// Base members are written before Thickness; Load reads them in the same order.
			base.Save(writer);
			this.Properties.Save(writer);
			PersistableStyle persistStyle = writer.Style;
			if (Properties.ShouldSerialize(writer, PropertyIndex.Thickness))
			{
				writer.Write("Thickness", this.m_thickness);
			}
		}

		[System.CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			this.Properties.Load(reader);
            PersistableStyle persistStyle = reader.Style;
            // Under a non-legacy style, a missing Thickness falls back to 0.005 through
            // ResetThickness, which also repaints.
            bool resetMembersDefaultsIfObseleteOrNotArchived = (reader.Style & PersistableStyle.LegacyDesigner) == PersistableStyle.Default;
            bool loaded = false;
			// When the manager says not to read the slot, loaded stays false, so a non-legacy load
			// still resets to 0.005.
			if (Properties.ShouldSerialize(reader, PropertyIndex.Thickness))
			{
				float value = 0f;
				loaded = reader.Read("Thickness", ref value);
				if (loaded)
				{
					// Goes through the manager, unlike the constructor, so a loaded value counts
					// as set.
					this.m_thickness = Properties.Set<float >(value, PropertyIndex.Thickness);
				}
			}
			if (resetMembersDefaultsIfObseleteOrNotArchived && !loaded)
			{
				this.ResetThickness();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeThickness()
		{
			// Picked up by name by the component model's ShouldSerialize convention, so the name
			// must match the property.
			return Properties.IsSet(PropertyIndex.Thickness);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetThickness()
		{
			// Reset returns the default that is then stored, so the field and the manager agree on
			// 0.005.
			this.m_thickness = Properties.Reset<float >(PropertyIndex.Thickness, s_defaultTickness);
			Repaint();
		}
	}
}
