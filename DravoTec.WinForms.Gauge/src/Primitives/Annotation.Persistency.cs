/*
 * Adds Annotation's own persisted state, Layout and Angle, on top of BaseViewable's. This happens
 * both in the binary property-manager snapshot and in the named-value persistence stream. Each
 * override runs the base part first and then its own. The layout attributes are handled as a
 * nested child container, so saving and restoring must walk the same level and index order.
 */
using System;
using DravoTec.WinForms.Gauge.Designer;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
	using IPropertyManagerContainer = SysaVo.WinForms.Internal.IPropertyManagerContainer;

	partial class Annotation : IPropertyManagerContainer
	{
		/// <summary>
		/// PropertyIndex values are positions in this array: Layout is 0 and Angle is 1.
		/// </summary>
		private static readonly string[] PropertyNames = new string[] { "Layout", "Angle" };

		private static class PropertyIndex
		{
			public const int Layout = 0;
			public const int Angle = 1;
		}

		/// <summary>
		/// The one-element array holds 0, the Layout index. This matches the single nested
		/// container returned below; BaseViewable passes an empty array and has no containers.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[1]);

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection collection = new PropertyManager.ContainerCollection(1);
			collection.Add(m_layout, PropertyIndex.Layout);
			return collection;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, 
			out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This object's state goes at the given level and index. Base state goes one level
			// deeper at index 0, and the layout container at index 1. RestorePropertyManagers
			// reads them back in the same order.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level+1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			PropertyManager.ContainerCollection containers=GetPropertyManagerContainers();
			containers.ResolveNestedProperties(ref Properties, savedPropertyManagers, level+1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level+1, 0, reverseOperations);

			PropertyManager.ContainerCollection containers=GetPropertyManagerContainers();
			containers.RestorePropertyManagers(ref Properties, savedPropertyManagers, level+1, 1, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			PropertyManager.ContainerCollection containers=GetPropertyManagerContainers();
			containers.ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			PropertyManager.ContainerCollection containers=GetPropertyManagerContainers();
			containers.MakeSetDirty(ref Properties);
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);

			bool success = false;
			if(success) return;

			Properties.Save(writer);
			IPersistBase rootWriter = writer;
			PersistableStyle rootWriterStyle=rootWriter.Style;

			// Layout is always written as an object, without the ShouldSerialize check that Angle
			// gets.
			writer.WriteObject("Layout", m_layout, typeof(LayoutAttributes));

			if(Properties.ShouldSerialize(writer, PropertyIndex.Angle)) writer.Write("Angle", m_angle);
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			bool success = false;
			if( success ) return;

			IPersistBase rootReader = reader;
			Properties.Load(reader);

			// Readers without the Designer style flag count as master readers. Only master readers
			// reset Angle to its default when it is missing or can't be read.
			bool isMasterReader = ((rootReader.Style & PersistableStyle.Designer) == PersistableStyle.None);

			success = false;
			// A failed read leaves the current layout object in place.
			if(Properties.ShouldSerialize(reader, PropertyIndex.Layout)) {
				LayoutAttributes layout = (LayoutAttributes) reader.ReadObject("Layout", m_layout, typeof(LayoutAttributes), out success);
				if(success) m_layout = layout;
			}

			success = false;
			if(Properties.ShouldSerialize(reader, PropertyIndex.Angle))
			{
				float angle = 0;
				success = reader.Read("Angle", ref angle);
				// A loaded angle is marked as set. Unlike values passed to the Angle setter, it
				// isn't passed through ReduceAngle.
				if(success) m_angle = Properties.Set(angle, PropertyIndex.Angle);
			}
			if(isMasterReader && !success) ResetAngle();
		}
	}
}
