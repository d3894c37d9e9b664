/*
 * Keeps a colour and a visibility flag, with a property manager that records which of them were
 * set. Save and Load write and read only those slots. Each IPropertyManagerContainer and
 * IPersistable member is implemented explicitly and forwards to a protected virtual method, so
 * subclasses can override it. Nothing is nested, so the manager's flags are the whole state.
 */
using SysaVo.WinForms.Internal;
using System.Drawing;

namespace DravoTec.WinForms.Gauge.Primitives
{
	/// <summary>
	/// Colour and visibility pair with set/dirty tracking; unlike the other classes it triggers no
	/// repaint on change.
	/// </summary>
	internal class ColorState : IColorable, IViewable, IPersistable, IPropertyManagerContainer
	{
		/// <summary>
		/// Slots follow PropertyIndex: 0 is Visible, 1 is Color.
		/// </summary>
		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(PropertyNames, new int[0]);

		private static class PropertyIndex
		{
			public const int Visible = 0;

			public const int Color = 1;
		}

		/// <summary>
		/// Order must match PropertyIndex.
		/// </summary>
		private static readonly string[] PropertyNames = new string[]
		{
			"Visible",
			"Color"
		};

		private Color m_color;

		/// <summary>
		/// Starts false, the same value ResetVisible restores.
		/// </summary>
		private bool m_visible;

		public bool Visible
		{
			get
			{
				return this.m_visible;
			}
			set
			{
				// Marks Visible as set, so it is then written by Save.
				this.m_visible = Properties.Set<bool >(value, PropertyIndex.Visible);
			}
		}

		/// <summary>
		/// The colour given here is not marked as set, so it is only written when changed through
		/// the property.
		/// </summary>
		public ColorState(Color color)
		{
			this.m_color = color;
		}

		/// <summary>
		/// Leaves the colour as Color.Empty, whose alpha is 0.
		/// </summary>
		public ColorState() : this(Color.Empty)
		{
		}

		public Color Color
		{
			get
			{
				return this.m_color;
			}
			set
			{
				this.m_color = Properties.Set<Color >(value, PropertyIndex.Color);
			}
		}

		public Color AppliedColor
		{
			get
			{
				// Returns the stored colour unchanged; nothing derives it from other state.
				return this.Color;
			}
		}

		public byte AlphaTransparency
		{
			get
			{
				// Alpha of the stored colour; Color.Empty yields 0.
				return this.Color.A;
			}
		}

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		/// <summary>
		/// Leaf container: nothing nested, so the flags are this manager's alone.
		/// </summary>
		protected virtual void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			this.Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = Properties.IsAnySet;
			isAnyPropertyDirty = Properties.IsAnyDirty;
		}

		void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Explicit interface member, so callers reach the virtual version and any override of
			// it.
			this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		protected virtual void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.Properties.RestoreFromState(savedPropertyManagers, level, index);
		}

		void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		protected virtual void ResetDirty()
		{
			this.Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			this.ResetDirty();
		}

		protected virtual void MakeSetDirty()
		{
			this.Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			this.MakeSetDirty();
		}

		void IPersistable.Save(IPersistWriter writer)
		{
			this.Save(writer);
		}

		protected virtual void Save(IPersistWriter writer)
		{
			// The manager's state is written before the values, the same order Load reads them in.
			this.Properties.Save(writer);
			PersistableStyle persistStyle = writer.Style;
			if (Properties.ShouldSerialize(writer, PropertyIndex.Visible))
			{
				writer.Write("Visible", this.m_visible);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.Color))
			{
				writer.Write("Color", this.m_color);
			}
		}

		void IPersistable.Load(IPersistReader reader)
		{
			this.Load(reader);
		}

		protected virtual void Load(IPersistReader reader)
		{
			this.Properties.Load(reader);
			PersistableStyle persistStyle = reader.Style;
			// Under a non-legacy style, values missing from the stream reset: Visible to false,
			// Color to Color.Empty, not to the constructor's colour.
			bool resetMissing = (reader.Style & PersistableStyle.LegacyDesigner) == PersistableStyle.Default;
			bool loaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Visible))
			{
				bool visible = false;
				loaded = reader.Read("Visible", ref visible);
				if (loaded)
				{
					this.m_visible = Properties.Set<bool >(visible, PropertyIndex.Visible);
				}
			}
			if (resetMissing && !loaded)
			{
				this.ResetVisible();
			}
			// Cleared so that the reset test for Color depends only on the Color read. For
			// example, a non-legacy stream holding Color but not Visible resets Visible to false
			// and loads Color.
			loaded = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Color))
			{
				Color c = default(Color);
				loaded = reader.Read("Color", ref c);
				if (loaded)
				{
					this.m_color = Properties.Set<Color >(c, PropertyIndex.Color);
				}
			}
			// Under the legacy style a missing value keeps whatever the object already held.
			if (resetMissing && !loaded)
			{
				this.ResetColor();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeVisible()
		{
			// Follows the component model's ShouldSerialize naming convention, so the name must
			// match the property.
			return Properties.IsSet(PropertyIndex.Visible);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetVisible()
		{
			// Unlike the other classes, no repaint follows a reset.
			this.m_visible = Properties.Reset<bool >(PropertyIndex.Visible, false);
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeColor()
		{
			return Properties.IsSet(PropertyIndex.Color);
		}

		[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
		public void ResetColor()
		{
			// Resets to Color.Empty whatever colour the constructor was given.
			this.m_color = Properties.Reset<Color >(PropertyIndex.Color, Color.Empty);
		}
	}
}
