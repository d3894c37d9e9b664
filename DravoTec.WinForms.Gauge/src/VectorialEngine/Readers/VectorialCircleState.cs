/*
 * Describes an ellipse by its center and size, keeping both in its own property manager on top of
 * the one the base shape state uses. CreatePath turns the pair into an ellipse path. Each
 * persistence and dirty-tracking override handles the base class and this class's manager in a
 * fixed order. Save and Load, and ResolveNestedProperties and RestorePropertyManagers, must keep
 * that order in step, because each reads back what the other wrote.
 */
using System.Drawing;
using System.ComponentModel;
using SysaVo.WinForms.Internal;
using System.IO;

namespace DravoTec.WinForms.Gauge.VectorialEngine.Readers
{
    [System.Reflection.Obfuscation(Exclude = true)]
	internal sealed class VectorialCircleState : VectorialShapeState, SysaVo.WinForms.Internal.IPropertyManagerContainer
	{
	    public VectorialCircleState() 
	    {
	    }
	    
	    /// <summary>
	    /// Both setters pass the value through the manager under their own index and keep the value
	    /// it returns.
	    /// </summary>
	    public PointF Center
	    {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_center; }
            set { m_center = this.Properties.Set<PointF>(value, PropertyIndex.Center); }
	    }
	    
	    public SizeF Size
	    {
			[System.Diagnostics.DebuggerStepThrough()]
            get { return m_size; }
            set { m_size = this.Properties.Set<SizeF>(value, PropertyIndex.Size); }
	    }

		/// <summary>
		/// The bounding rectangle is centred on m_center: center (10, 20) with size 4 x 6 gives a
		/// rectangle at (8, 17), 4 wide and 6 high. The reset size of 0 x 0 gives an empty
		/// rectangle.
		/// </summary>
		public override System.Drawing.Drawing2D.GraphicsPath CreatePath()
		{
			System.Drawing.RectangleF rect = new System.Drawing.RectangleF(
				new PointF(m_center.X - (m_size.Width / 2.0f), m_center.Y - (m_size.Height / 2.0f)),
				m_size);
			System.Drawing.Drawing2D.GraphicsPath path = new System.Drawing.Drawing2D.GraphicsPath();
			path.AddEllipse(rect);
			return path;
		}

		/// <summary>
		/// Indices into this class's own manager; they overlap the base class's indices without
		/// clashing because the two managers are separate objects.
		/// </summary>
		private static class PropertyIndex
		{
			public const int Center = 0;
			public const int Size = 1;
		}

        private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        /// <summary>
        /// Writes this manager's state at level before the base writes its own at level + 1, the
        /// order RestorePropertyManagers reads it back. The base call assigns both out flags, which
        /// are then widened with this manager's set and dirty state.
        /// </summary>
        protected override void ResolveNestedProperties(
			System.IO.BinaryWriter savedPropertyManagers, 
			int level, 
			int index, 
			bool reverseOperations, 
			out bool isAnyPropertySet, 
			out bool isAnyPropertyDirty)
        {
            this.Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(
                savedPropertyManagers,
                level + 1,
                0,
                reverseOperations,
                out isAnyPropertySet,
                out isAnyPropertyDirty);
            isAnyPropertySet |= this.Properties.IsAnySet;
            isAnyPropertyDirty |= this.Properties.IsAnyDirty;
        }

        protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            this.Properties.RestoreFromState(savedPropertyManagers, level, index);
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

        /// <summary>
        /// Base properties are written before Center and Size, the same order Load reads them; each
        /// value is written only when the manager says it should be serialized.
        /// </summary>
        protected override void Save(IPersistWriter writer)
        {
            base.Save(writer);
            this.Properties.Save(writer);
            IPersistBase adapter = writer;
            PersistableStyle style = adapter.Style;

			if (this.Properties.ShouldSerialize(writer, PropertyIndex.Center))
                SysaVo.WinForms.Internal.SerializationExtenders.Write(writer, "Center", this.m_center);

			if (this.Properties.ShouldSerialize(writer, PropertyIndex.Size))
                SysaVo.WinForms.Internal.SerializationExtenders.Write(writer, "Size", this.m_size);
        }

        protected override void Load(IPersistReader reader)
        {
            base.Load(reader);
            this.Properties.Load(reader);
            IPersistBase adapter = reader;
            // True when the persistence style lacks any bit of All; then a property that is not
            // read back is reset to its default instead of keeping its current value.
            bool requireDefaultInit = (adapter.Style & PersistableStyle.All) != PersistableStyle.All;

			bool flagDefined = false;
            if (this.Properties.ShouldSerialize(reader, PropertyIndex.Center))
            {
                PointF value = new PointF();
				flagDefined = SysaVo.WinForms.Internal.SerializationExtenders.Read(reader, "Center", ref value);
				
				if (flagDefined)
					m_center = this.Properties.Set<PointF>(value, PropertyIndex.Center);
            }

			// Also taken when ShouldSerialize skipped the read, since flagDefined is still false:
			// a partial load with no Center entry leaves the center at (0, 0).
			if (requireDefaultInit && !flagDefined)
				this.ResetCenter();

            // Cleared so that the Center result cannot count as a Size read.
            flagDefined = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Size))
            {
                SizeF value = new SizeF();
				flagDefined = SysaVo.WinForms.Internal.SerializationExtenders.Read(reader, "Size", ref value);
				
				if (flagDefined)
					m_size = this.Properties.Set<SizeF>(value, PropertyIndex.Size);
            }

			if (requireDefaultInit && !flagDefined)
				this.ResetSize();
        }

        /// <summary>
        /// ShouldSerializeCenter/ResetCenter and the Size pair follow the naming pattern that
        /// System.ComponentModel looks up by reflection.
        /// </summary>
        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeCenter()
        {
            return this.Properties.IsSet(PropertyIndex.Center);
        }
                                               

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetCenter()
        {
            this.m_center = this.Properties.Reset<PointF>(PropertyIndex.Center, new PointF());
        }

        [System.Reflection.Obfuscation(Exclude=true)]
        private bool ShouldSerializeSize()
        {
            return this.Properties.IsSet(PropertyIndex.Size);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetSize()
        {
			this.m_size = this.Properties.Reset<SizeF>(PropertyIndex.Size, new SizeF());
        }

        private System.Drawing.PointF m_center;
		private System.Drawing.SizeF m_size;
		/// <summary>
		/// Positions match the PropertyIndex constants: "Center" is 0 and "Size" is 1.
		/// </summary>
		private static readonly string[] PropertyNames = {"Center", "Size"};
		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(VectorialCircleState.PropertyNames, new int[0]);
	}
}
