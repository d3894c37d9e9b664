/*
 * Base state for a parsed vector shape. It keeps eight styling properties (flags, pen, opacity,
 * color, brush name, masks, id and blending mode) in a property manager that tracks which are set
 * and dirty. Save and Load persist them by name through IPersistWriter and IPersistReader; on a
 * partial style, Load resets any value it does not find to a default. Nested manager state is
 * saved and restored level by level, with the pen as the nested container. Explicit interface
 * members forward to protected virtuals, so subclasses extend each step and supply CreatePath.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using System.ComponentModel;
using SysaVo.WinForms.Internal;
using System.Drawing.Drawing2D;
using DravoTec.WinForms.Gauge;
using DravoTec.WinForms.Gauge.VectorialEngine.Readers;
using DravoTec.WinForms.Gauge.VectorialEngine.Serialization;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
    [System.Reflection.Obfuscation(Exclude = true)]
	internal abstract class VectorialShapeState:IVectorialShapeState, SysaVo.WinForms.Internal.IPersistable, SysaVo.WinForms.Internal.IPropertyManagerContainer
	{
        /// <summary>
        /// The Properties field initializer has already run before this body, so ResetMasks can go
        /// through the manager here.
        /// </summary>
        public VectorialShapeState()
        {
            // The constructor starts at Normal, the same default that ResetBlendingMode and a
            // partial Load fall back to.
            m_blendingMode = AdobeBlendingMode.Normal;
            this.ResetMasks();
            // Visible and Exclude are plain fields outside the manager, so Save, Load and the
            // dirty tracking never touch them.
            m_visible = true;
            m_exclude = false;
        }

        /// <summary>
        /// Does nothing here; subclasses can override it.
        /// </summary>
        public virtual void Dispose()
        {
        }

        public bool Exclude
        {
            get
            {
                return m_exclude;
            }
            set
            {
                m_exclude = value;
            }
        }

        public bool Visible
        {
            get
            {
                return m_visible;
            }
            set
            {
                m_visible = value;
            }
        }

        public VectorialShapeFlags Flags
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_flags; }
        }

        /// <summary>
        /// ORs the new bits into m_flags. The manager is given only the argument, and its return
        /// value is not stored, unlike the Set methods below.
        /// </summary>
        public void AddFlags(VectorialShapeFlags flags)
        {
            m_flags |= flags;
            this.Properties.Set<VectorialShapeFlags>(flags, PropertyIndex.Flags);
        }

        public PenState Pen
        {
            get { return m_pen; }
        }

        /// <summary>
        /// Like the other Set methods, stores the value the manager returns for this index.
        /// </summary>
        public void SetPen(PenState pen)
        {
            m_pen = this.Properties.Set<PenState>(pen, PropertyIndex.Pen);
        }

        public VectorialOpacity Opacity
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_opacity; }
        }

        public void SetOpacity(VectorialOpacity opacity)
        {
            m_opacity = this.Properties.Set<VectorialOpacity>(opacity, PropertyIndex.Opacity);
        }

        public System.Drawing.Color Color
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_color; }
        }

        public void SetColor(System.Drawing.Color color)
        {
            m_color = this.Properties.Set<System.Drawing.Color>(color, PropertyIndex.Color);
        }

        public string BrushName
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_brushName; }
        }

        public void SetBrushName(string brushName)
        {
            m_brushName = this.Properties.Set<string>(brushName, PropertyIndex.BrushName);
        }

        public MaskTypes Masks
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_masks; }
        }

        /// <summary>
        /// Accumulates: with Masks already A, AddMasks(B) leaves A | B, and that combined value is
        /// what the manager records.
        /// </summary>
        public void AddMasks(MaskTypes masks)
        {
            m_masks |= masks;
            this.Properties.Set<MaskTypes>(m_masks, PropertyIndex.Masks);
        }

        public string Id
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_id; }
        }

        public void SetId(string id)
        {
            m_id = this.Properties.Set<string>(id, PropertyIndex.Id);
        }

        public AdobeBlendingMode BlendingMode
        {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_blendingMode; }
        }

        public void SetBlendingMode(AdobeBlendingMode blendingMode)
        {
            m_blendingMode = this.Properties.Set<AdobeBlendingMode>(blendingMode, PropertyIndex.BlendingMode);
        }

        /// <summary>
        /// Gives for example "VectorialCircleState (ID: c1)"; a null id formats as an empty string.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0} (ID: {1})", this.GetType().Name, m_id);
        }

		public abstract GraphicsPath CreatePath();

        /// <summary>
        /// Indices into this class's own manager, from Flags at 0 to BlendingMode at 7.
        /// </summary>
        private static class PropertyIndex
        {
            public const int Flags = 0;
            public const int Pen = 1;
            public const int Opacity = 2;
            public const int Color = 3;
            public const int BrushName = 4;
            public const int Masks = 5;
            public const int Id = 6;
            public const int BlendingMode = 7;
        }

        /// <summary>
        /// Registers the pen as the only nested container, under the Pen index; a new collection is
        /// built on every call.
        /// </summary>
        private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            SysaVo.WinForms.Internal.PropertyManager.ContainerCollection containers = new SysaVo.WinForms.Internal.PropertyManager.ContainerCollection(1);
            containers.Add(this.m_pen, PropertyIndex.Pen);
            return containers;
        }

        /// <summary>
        /// Saves this manager's state at the given level and clears both out flags. The pen
        /// container then writes at level + 1 and updates the flags through ref.
        /// VectorialCircleState calls this after saving its own manager, passing its level + 1.
        /// </summary>
        protected virtual void ResolveNestedProperties(
			System.IO.BinaryWriter savedPropertyManagers, 
			int level, 
			int index, 
			bool reverseOperations, 
			out bool isAnyPropertySet, 
			out bool isAnyPropertyDirty)
        {
            this.Properties.SaveState(savedPropertyManagers, level, index);
            isAnyPropertySet = isAnyPropertyDirty = false;
            this.GetPropertyManagerContainers().ResolveNestedProperties(ref this.Properties, savedPropertyManagers, level + 1, 0, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
        }

        /// <summary>
        /// Reads state back in the order ResolveNestedProperties wrote it: this manager at level,
        /// then the pen container at level + 1.
        /// </summary>
        protected virtual void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            this.Properties.RestoreFromState(savedPropertyManagers, level, index);
            this.GetPropertyManagerContainers().RestorePropertyManagers(ref this.Properties, savedPropertyManagers, level+1, 0, reverseOperations);
        }

        /// <summary>
        /// Dirty reset and dirty marking both go through the container collection, with this
        /// manager passed by ref alongside the pen container.
        /// </summary>
        protected virtual void ResetDirty()
        {
			this.GetPropertyManagerContainers().ResetDirty(ref this.Properties);
		}

        protected virtual void MakeSetDirty()
        {
			this.GetPropertyManagerContainers().MakeSetDirty(ref this.Properties);
		}

        /// <summary>
        /// These explicit members only forward to the protected virtuals, so a call through the
        /// interface reaches a subclass override such as VectorialCircleState's.
        /// </summary>
        void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
			this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
        }

        void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
			this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        void IPropertyManagerContainer.ResetDirty()
        {
			this.ResetDirty();
		}

        void IPropertyManagerContainer.MakeSetDirty()
        {
			this.MakeSetDirty();
        }

        void IPersistable.Save(IPersistWriter writer)
        {
			this.Save(writer);
        }

        /// <summary>
        /// Writes each property in index order, and only when the manager says it should be
        /// serialized. Enums are widened to ulong together with their type, the pen goes through
        /// WriteObject and opacity through the gauges extender; Load reads the names in the same
        /// order.
        /// </summary>
        protected virtual void Save(IPersistWriter writer)
        {
            this.Properties.Save(writer);
            IPersistBase adapter = writer;
            PersistableStyle style = adapter.Style;

			if (this.Properties.ShouldSerialize(writer, PropertyIndex.Flags))
				writer.WriteEnum("Flags", (ulong) this.m_flags, typeof(VectorialShapeFlags));

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.Pen))
                    writer.WriteObject("Pen", this.m_pen, typeof(PenState));

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.Opacity))
                    SysaVo.WinForms.Internal.GaugesSerializationExtenders.Write(writer, "Opacity", this.m_opacity);

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.Color))
                    writer.Write("Color", this.m_color);

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.BrushName))
                    writer.Write("BrushName", this.m_brushName);

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.Masks))
                    writer.WriteEnum("Masks", (ulong) this.m_masks, typeof(MaskTypes));

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.Id))
                    writer.Write("Id", this.m_id);

                if (this.Properties.ShouldSerialize(writer, PropertyIndex.BlendingMode))
                    writer.WriteEnum("BlendingMode", (ulong) this.m_blendingMode, typeof(AdobeBlendingMode));
        }

        void IPersistable.Load(IPersistReader reader)
		{
            this.Load(reader);
		}

        /// <summary>
        /// Every property follows one pattern: read it if the manager allows, and store it through
        /// Set when the entry was found. Otherwise, when the style is partial, reset it to its
        /// default. flagDefined is cleared before each property so one result never carries over to
        /// the next.
        /// </summary>
        protected virtual void Load(IPersistReader reader)
		{
            this.Properties.Load(reader);
			IPersistBase persist = reader;
            // True when the style lacks any bit of PersistableStyle.All; with the full style,
            // properties that are not found keep their current values.
            bool requireDefaultInit = (persist.Style & PersistableStyle.All) != PersistableStyle.All;

            bool flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Flags))
			{
                VectorialShapeFlags value = (VectorialShapeFlags) reader.ReadEnum("Flags", typeof(VectorialShapeFlags), out flagDefined);
                if (flagDefined)
					m_flags = this.Properties.Set<VectorialShapeFlags>(value, PropertyIndex.Flags);
			}

			// With a partial style and no Flags entry, flags fall back to None.
			if (requireDefaultInit && !flagDefined)
				this.ResetFlags();

			flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Pen))
			{
				PenState value = (PenState) reader.ReadObject("Pen", this.m_pen, typeof(PenState), out flagDefined);
				if (flagDefined)
					m_pen = this.Properties.Set<PenState>(value, PropertyIndex.Pen);
			}

            // Reset to null rather than to a default pen, so Pen can be null after a partial load.
            if (requireDefaultInit && !flagDefined)
                this.m_pen = this.Properties.Reset<PenState>(PropertyIndex.Pen, null); //since now it can be null
			
			flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Opacity))
			{
				VectorialOpacity value = new VectorialOpacity();
                flagDefined = SysaVo.WinForms.Internal.GaugesSerializationExtenders.Read(reader, "Opacity", ref value);
				if (flagDefined)
					m_opacity = this.Properties.Set<VectorialOpacity>(value, PropertyIndex.Opacity);
			}

			// Falls back to a value of 0, not to FullOpacity's 1.
			if (requireDefaultInit && !flagDefined)
				this.ResetOpacity();

            flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Color))
			{
				Color value = Color.Empty;
				flagDefined = reader.Read("Color", ref value);
				if (flagDefined)
					m_color = this.Properties.Set<Color>(value, PropertyIndex.Color);
			}

			if (requireDefaultInit && !flagDefined)
				this.ResetColor();

			flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.BrushName))
			{
                string value = null;
				flagDefined = reader.Read("BrushName", ref value);
				if (flagDefined)
					m_brushName = this.Properties.Set<string>(value, PropertyIndex.BrushName);
			}

			if (requireDefaultInit && !flagDefined)
				this.ResetBrushName();

            flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Masks))
			{
                MaskTypes value = (MaskTypes) reader.ReadEnum("Masks", typeof(MaskTypes), out flagDefined);
                if (flagDefined)
					m_masks = this.Properties.Set<MaskTypes>(value, PropertyIndex.Masks);
			}

			// Uses the same None default the constructor sets, so a partial load without Masks
			// matches a new shape.
			if (requireDefaultInit && !flagDefined)
				this.ResetMasks();

			flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Id))
			{
				string value = null;
				flagDefined = reader.Read("Id", ref value);
				if (flagDefined)
					m_id = this.Properties.Set<string>(value, PropertyIndex.Id);
			}

    		if (requireDefaultInit && !flagDefined)
				this.ResetId();

			flagDefined = false;
            if (this.Properties.ShouldSerialize(reader, PropertyIndex.BlendingMode))
			{
                AdobeBlendingMode value = (AdobeBlendingMode) reader.ReadEnum("BlendingMode", typeof(AdobeBlendingMode), out flagDefined);
                if (flagDefined)
					m_blendingMode = this.Properties.Set<AdobeBlendingMode>(value, PropertyIndex.BlendingMode);
			}

			if (requireDefaultInit && !flagDefined)
                this.ResetBlendingMode();
		}

        /// <summary>
        /// ShouldSerializeX reports whether the manager has that property set; ResetX clears it and
        /// stores the default the manager returns. Each pair follows the naming pattern that
        /// System.ComponentModel finds by reflection.
        /// </summary>
        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeFlags()
        {
            return this.Properties.IsSet(PropertyIndex.Flags);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetFlags()
        {
            this.m_flags = this.Properties.Reset<VectorialShapeFlags>(PropertyIndex.Flags, VectorialShapeFlags.None); 
        }

        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeOpacity()
        {
            return this.Properties.IsSet(PropertyIndex.Opacity);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetOpacity()
        {
            // A default-constructed VectorialOpacity has Value 0 and AlphaTransparency 0.
            this.m_opacity = this.Properties.Reset<VectorialOpacity>(PropertyIndex.Opacity, new VectorialOpacity());
        }

        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeColor()
        {
            return this.Properties.IsSet(PropertyIndex.Color);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetColor()
        {
            this.m_color = this.Properties.Reset<System.Drawing.Color>(PropertyIndex.Color, System.Drawing.Color.Empty);
        }

        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeBrushName()
        {
            return this.Properties.IsSet(PropertyIndex.BrushName);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetBrushName()
        {
            // BrushName and Id both reset to null.
            this.m_brushName = this.Properties.Reset<string>(PropertyIndex.BrushName, null);
        }

        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeMasks()
        {
            return this.Properties.IsSet(PropertyIndex.Masks);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetMasks()
        {
            this.m_masks = this.Properties.Reset<MaskTypes>(PropertyIndex.Masks, MaskTypes.None);
        }

        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeId()
        {
            return this.Properties.IsSet(PropertyIndex.Id);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetId()
        {
            this.m_id = this.Properties.Reset<string>(PropertyIndex.Id, null);
        }

        [System.Reflection.Obfuscation(Exclude = true)]
        private bool ShouldSerializeBlendingMode()
        {
            return this.Properties.IsSet(PropertyIndex.BlendingMode);
        }
                                               
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetBlendingMode()
        {
            // Resets to the Normal used by the constructor; a partial Load with no
            // BlendingMode value therefore gives Normal.
            this.m_blendingMode = this.Properties.Reset<AdobeBlendingMode>(PropertyIndex.BlendingMode, AdobeBlendingMode.Normal);
        }

        private VectorialShapeFlags m_flags;
		private PenState m_pen;
		private VectorialOpacity m_opacity;
		private System.Drawing.Color m_color;
		private string m_brushName;
		private MaskTypes m_masks;
		private string m_id;
		private AdobeBlendingMode m_blendingMode;
		/// <summary>
		/// Names in the same order as PropertyIndex, from "Flags" at 0 to "BlendingMode" at 7.
		/// </summary>
		private static readonly string[] PropertyNames = {"Flags", "Pen", "Opacity", "Color", "BrushName", "Masks", "Id", "BlendingMode"};
        /// <summary>
        /// This class level's own manager; VectorialCircleState keeps a separate one for Center and
        /// Size. It is passed by ref in the nested-container calls, so it cannot be readonly.
        /// </summary>
        private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(VectorialShapeState.PropertyNames, new int[0]);
		private bool m_visible;
		private bool m_exclude;
    }
}
