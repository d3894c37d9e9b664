/*
 * Makes a gauge radial by overriding factory methods, so the base Gauge builds a radial rendering
 * factory, radial scales and scale collection, a needle as default indicator and a radial border.
 * The Border, Scales and MainScale properties hide the base ones and cast the base getters'
 * results to the radial types. It also joins the property-manager persistence chain: its own
 * PropertyManager handles one level, then the base class handles the next. Save and Load run the
 * base first, then this class's properties, then a post-step.
 */
namespace DravoTec.WinForms.Gauge
{
    using DravoTec.WinForms.Gauge.Designer;
    using SysaVo.WinForms.Internal;
    using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.IO;
    using System.Drawing;
    using System.Drawing.Printing;
    using System.Windows.Forms;

    /// <summary>
    /// Gauge with a radial shape.
    /// </summary>
    [LicenseProvider(typeof(RegistryLicenseProvider))]
    [ToolboxItem(typeof(GaugeWinToolboxItem))]
    [GaugeToolboxBitmap(typeof(RadialGauge))]
    public class RadialGauge : Gauge, IPropertyManagerContainer
    {
        /// <summary>
        /// Empty, so this class's manager tracks no named properties of its own; it is still called
        /// at this class's level during save and restore.
        /// </summary>
        private static readonly string[] PropertyNames = new string[] {
		};

        private PropertyManager Properties = new PropertyManager(
            PropertyNames, new int[0]);

        /// <summary>
		/// Creates a radial gauge.
		/// </summary>
		public RadialGauge()
        {
		}

        internal override IRenderingSystemFactory CreateRenderingSystemFactory()
        {
            // The factory receives the same border object that the Border property casts to
            // RadialBorder.
            return new RadialRenderingSystemFactory(GetBorder());
        }

        internal override Scale CreateScale()
        {
            return new RadialScale();
        }

        internal override ScaleCollection CreateScaleCollection()
        {
            return new RadialScaleCollection(this);
        }

        internal override Indicator CreateDefaultIndicator()
        {
            // A radial gauge gets a Needle when an indicator is created without a type being
            // given.
            return new Needle();
        }

        /// <summary>
        /// Gets the default size of the radial gauge (200, 200 pixels).
        /// </summary>
        protected override Size DefaultSizeInPixels
        {
            get
            {
                return new Size(200, 200);
            }
        }

        // P R O P E R T I E S

        /// <summary>
        /// Gets the border around the gauge.
        /// </summary>
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [NotifyParentProperty(true)]
        [EldevexDescription("RadialGauge.Border")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
#pragma warning disable 109
        public new RadialBorder Border
        {
            get
            {
                // The cast depends on CreateBorder below returning a RadialBorder; any other
                // Border type would throw InvalidCastException here.
                return (RadialBorder)GetBorder();
            }
        }
#pragma warning restore 109

        protected internal override Border CreateBorder()
        {
            return new RadialBorder(this);
        }

        /// <summary>
        /// Gets the scales of the gauge.
        /// </summary>
        [EldevexCategory(EldevexCategoryType.Behavior)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        [NotifyParentProperty(true)]
        [EldevexDescription("RadialGauge.Scales")]
#pragma warning disable 109
        public new RadialScaleCollection Scales
        {
            get
            {
                // The cast depends on CreateScaleCollection returning a RadialScaleCollection.
                return (RadialScaleCollection)GetScales();
            }
        }
#pragma warning restore 109

        /// <summary>
        /// Gets the main scale of the gauge.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [NotifyParentProperty(true)]
        [EldevexDescription("RadialGauge.MainScale")]
        [EldevexCategory(EldevexCategoryType.Behavior)]
#pragma warning disable 109
        public new RadialScale MainScale
        {
            get
            {
                // The cast depends on the main scale being a RadialScale, the type CreateScale
                // makes.
                return (RadialScale)GetMainScale();
            }
        }
#pragma warning restore 109

        private void AfterSave(IPersistWriter writer)
        {
            // The stream is rewound before a reader wraps it; otherwise reading would start at the
            // end of what was last written.
            m_lastSavedPropertyManager.Position = 0;
            // Restores from the root of the chain: level 0, index 0, no reversed operations.
            RestorePropertyManagers(new BinaryReader(m_lastSavedPropertyManager), 0, 0, false);

            PostSerialize();
        }
        private void AfterLoad(IPersistReader reader)
        {
            // PostSerialize runs before InitObjectsPostSerialization, in that order.
            PostSerialize();
            InitObjectsPostSerialization();
        }

        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers,
            int level, int index, bool reverseOperations,
            out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            // This class writes at the given level and index, then the base class writes at level
            // + 1 with index 0. For example, a call at level 0 stores this class at level 0 and
            // Gauge at level 1.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers,
                level + 1, 0, reverseOperations,
                out isAnyPropertySet, out isAnyPropertyDirty);
            // The base results are combined with this manager's flags by OR, so either layer can
            // report a set or dirty property.
            isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
            isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
		}

        [CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers,
            int level, int index, bool reverseOperations)
        {
            // Reads follow the same level order that ResolveNestedProperties used to write.
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers,
                level + 1, 0, reverseOperations);
        }

		protected override void ResetDirty()
		{
            // The base class is reset first, then this class's own manager.
            base.ResetDirty();
            Properties.ResetDirty();
        }

        protected override void MakeSetDirty()
        {
            // As in ResetDirty, the base class is handled first, then this class's own manager.
            base.MakeSetDirty();
            Properties.MakeSetDirty();
        }

        [CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
		    bool __eldevex;
		    __eldevex = false;
            if (__eldevex) return;
            // These properties are written after the base data; Load reads them in the same order.
            Properties.Save(writer);
            AfterSave(writer);
		}

        [CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
		    bool __eldevex;
		    __eldevex = false;
            if (__eldevex) return;
            // Reads this class's properties after the base data, matching the order Save wrote
            // them.
            Properties.Load(reader);
            AfterLoad(reader);
		}
    }
}
