/*
 * Connects BaseViewable to the property-manager snapshot protocol. It names the tracked
 * properties, saves and restores their state in binary streams, and clears or sets dirty flags.
 * Explicit IPropertyManagerContainer members forward to protected virtual methods. Annotation
 * overrides those methods to add its own properties and nested containers.
 */
using System;
using System.IO;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Primitives
{
	using IPropertyManagerContainer = SysaVo.WinForms.Internal.IPropertyManagerContainer;
	
	partial class BaseViewable
	{
		/// <summary>
		/// PropertyIndex values are positions in this array.
		/// </summary>
		private static readonly string[] PropertyNames = new string[] { "Visible", "LayerIndex", "LayerCacheType" };

		private static class PropertyIndex
		{
			public const int Visible = 0;
			public const int LayerIndex = 1;
			public const int LayerCacheType = 2;
		}

		/// <summary>
		/// The empty array means no nested containers, which matches GetPropertyManagerContainers
		/// returning null.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected virtual void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, 
			out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Writes only this level's state and reports its flags. This base has no children, so
			// it doesn't recurse and ignores reverseOperations.
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, 
			bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected virtual void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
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
	}
}
