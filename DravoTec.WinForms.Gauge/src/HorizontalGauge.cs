using System ;
using System.IO ;
using System.ComponentModel ;
using System.Drawing ;
using System.Drawing.Text ;
using System.Drawing.Design; 

using SysaVo.WinForms.Internal ;

using SFXUIR = SysaVo.WinForms.Internal.UIResourceProvider ;


namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    /// linear non-vertical gauge
    /// </summary>
    [Designer.GaugeToolboxBitmap(typeof(HorizontalGauge))]
    [ToolboxItem(typeof(GaugeWinToolboxItem))]

    [LicenseProvider(typeof(RegistryLicenseProvider))]
    public class HorizontalGauge : LinearGauge, IPropertyManagerContainer 
    {
        static readonly string[] PropertyNames = new string[] {
        };

        /// <summary>
        /// Built from an empty name list and an empty int array, so this manager holds no
        /// properties of its own. Saving it writes only its empty state.
        /// </summary>
        PropertyManager
            Properties = new PropertyManager(HorizontalGauge.PropertyNames, new int[] { });

        /// <summary>
        /// Ctor
        /// </summary>
        public HorizontalGauge() : base()
        {
        }

        protected override Size DefaultSizeInPixels
        {
            get
            {
                // Wide and short, 280 by 70 pixels, which suits a horizontal fill.
                return new Size(280, 70);
            }
        }

        internal override Indicator CreateDefaultIndicator()
        {
            return new Filler();
        }

        private void AfterSave(IPersistWriter writer)
        {
            // Even though we performed a save above, the load may need the data in the property 
            // manager to perform any 'side-effect'-related tasks.  Moreover, if we are serializing to
            // a IPersistWriter object, in all likelihood we're about to perform other Save operations 
            // (often to the same stream/archive) that will rewrite a lot of our data (including the           
            // property managers).  So it doesn't really hurt anything to do it this way
            // other than some performance.
            m_lastSavedPropertyManager.Position = 0;
            // Re-reads the snapshot left in m_lastSavedPropertyManager back into this control's
            // property manager, rewound to the start first. Level and index are both 0 and
            // operations are not reversed, matching a top-level restore.
            this.RestorePropertyManagers(new BinaryReader(m_lastSavedPropertyManager), 0, 0, false);
            
            
            // Runs only after the restore, so any follow-up work sees the restored property state.
            // Load ends with the same call, so both paths finish alike.
            this.PostSerialize();
        }

        private void AfterLoad(IPersistReader reader)
        {
            this.PostSerialize();
        }

        private PropertyManager.ContainerCollection
            GetPropertyManagerContainers()
        {
            // Returns null because this class has no nested property-manager containers.
            return null;
        }

        /// <summary>
        /// Writes this control's property state into the shared stream, then the base levels', and
        /// reports whether any property is set or dirty. It has no nested containers to visit.
        /// </summary>
        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {

            // no sub-containers at this time

            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
            // Taken after SaveState, so the flags describe the state that was just written.
            isAnyPropertySet = isAnyPropertySet | Properties.IsAnySet;
            isAnyPropertyDirty = isAnyPropertyDirty | Properties.IsAnyDirty;
        }

        void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations,
                out isAnyPropertySet, out isAnyPropertyDirty);
        }

        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index,
            bool reverseOperations)
        {
            // no containers in this class

            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }

        void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers,
            int level, int index, bool reverseOperations)
        {
            this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        protected override void ResetDirty()
        {
            base.ResetDirty();
            Properties.ResetDirty();
        }

        void IPropertyManagerContainer.ResetDirty()
        {
            this.ResetDirty();
        }

        protected override void MakeSetDirty()
        {
            base.MakeSetDirty();
            this.Properties.MakeSetDirty();
        }

        void IPropertyManagerContainer.MakeSetDirty()
        {
            this.MakeSetDirty();
        }

        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer)
        {
            // The base class is saved first and this class's properties after it. Load reads in
            // the same order, so the two must stay matched.
            base.Save(writer);

            Properties.Save(writer);

            AfterSave(writer);
        }

        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader)
        {
            // Must mirror Save: base data first, then Properties, then the after-load step.
            base.Load(reader);

            Properties.Load(reader);

            AfterLoad(reader);
        }

    }
}
