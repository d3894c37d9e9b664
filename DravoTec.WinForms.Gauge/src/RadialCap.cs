/*
 * Draws the cap image at the center of a radial scale and keeps its two settings, style and size
 * ratio, in a PropertyManager that records which ones were explicitly set. When the render tree
 * updates, rootNode_Update looks up the style's metadata and cached image, builds an image leaf
 * sized by Size, and, if the style rotates with a needle, turns it to the first Needle indicator's
 * displayed value and adds a second, unrotated leaf for the light effect. Save and Load move only
 * the properties the manager says to serialize. The nested-property methods store the manager
 * state at the current level before the base class continues at level + 1.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Reflection;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
    /// <summary>
    ///   The radial cap is the element that drives the needles. It's the one, for example, that can be seen in the center of most gauges. Here we made this visual element dynamically configurable from within the designer.
    /// </summary>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.BaseElement"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.ISizeable"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.HitDetection.IHitTestTarget"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Primitives.IElement"/>
    /// <seealso cref="T:DravoTec.WinForms.Gauge.Designer.Services.IGaugeServiceProviderContainer"/>
    /// <seealso cref="T:SysaVo.WinForms.Internal.IPropertyManagerContainer"/>
    public sealed class RadialCap :
    #region BaseClasses

        BaseElement,
    #endregion

    #region Interfaces

        ISizeable,
        IHitTestTarget,
    #endregion

        IGaugeServiceProviderContainer,
        IPropertyManagerContainer
    {
        /// <summary>
        /// Default size ratio. ResetSize restores it, and the DefaultValue attribute on Size
        /// names it.
        /// </summary>
        private const float c_defaultSize = 0.1f;
        /// <summary>
        /// Backing field for RadialCapStyle. The getter reads it through Properties.Get, with
        /// s_defaultStyle as the fallback.
        /// </summary>
        private RadialCapStyle m_radialCapStyle;
        /// <summary>
        /// Size ratio of the cap image. The setter rejects zero and negative values.
        /// </summary>
        private float m_size;
        /// <summary>
        /// Owning scale, fixed in the constructor. RelatedGauge, DefaultVisible and the needle
        /// lookup all read through it.
        /// </summary>
        private readonly RadialScale m_scale;
        /// <summary>
        /// Per-property state, addressed by the PropertyIndex constants.
        /// </summary>
        private PropertyManager Properties = new PropertyManager(PropertyNames);

        /// <summary>
        /// Style given to a new cap, and the fallback passed to Properties.Get in the
        /// RadialCapStyle getter.
        /// </summary>
        private static RadialCapStyle s_defaultStyle = RadialCapStyle.Cap01;
        /// <summary>
        /// Order must match PropertyIndex: "RadialCapStyle" is 0 and "Size" is 1.
        /// </summary>
        private static readonly string[] PropertyNames = new string[] {
            "RadialCapStyle",
            "Size"
        };

        private static class PropertyIndex
        {
            public const int RadialCapStyle = 0;
            public const int Size = 1;
        };

        #region Constructors
        /// <summary>
        /// Assigns defaults straight to the fields rather than through the setters, so the manager
        /// does not mark them as set and no repaint is requested during construction.
        /// </summary>
        internal RadialCap(RadialScale scale)
        {
            m_radialCapStyle = s_defaultStyle;
            m_size = c_defaultSize;
            m_scale = scale;
        }
        #endregion

        #region BaseElement members
        internal override BaseGauge RelatedGauge { get { return m_scale.RelatedGauge; } }
        /// <summary>
        /// Visible by default only when the owning scale is the main one.
        /// </summary>
        protected internal override bool DefaultVisible { get { return m_scale.Main ? true : false; } }

        #region Update logic

        /// <summary>
        /// Returns null unless the current style's metadata has RotateWithNeedle. Otherwise it
        /// returns the first indicator whose exact type is Needle; because it compares with
        /// GetType(), subclasses of Needle are skipped.
        /// </summary>
        internal Needle GetNeedleToRotateWith()
        {
            Needle needle = null;

            MetaDataRadialCap metaDataRadialCap = ResourceLibrary.Current.GetRadialCap(RadialCapStyle);
            if(metaDataRadialCap.RotateWithNeedle)
                foreach(Indicator indicator in m_scale.Indicators)
                    if(indicator.GetType() == typeof(Needle))
                    {
                        needle = (Needle)indicator;
                        break;
                    }

            return needle;
        }

        internal override void rootNode_Update(object sender, UpdateEventArgs e)
        {
            // Clearing first means a hidden cap leaves no leaves behind and repeated updates do
            // not pile up images.
            RootNode.Items.Clear();
            if(!Visible)
                return;

            MetaDataRadialCap theStyle = ResourceLibrary.Current.GetRadialCap(RadialCapStyle);
            // The image comes from the update's cache, keyed by the style's Image.
            CachedImage cachedImage = e.Cache[theStyle.Image];
            ImageLeaf imageLeaf = (ImageLeaf)cachedImage.CreateLeaf(this, this);
            RootNode.Items.Add(imageLeaf);

            imageLeaf.Size = m_size;

            // The cast requires RelatedGauge to be a Gauge; any other BaseGauge would throw
            // InvalidCastException here.
            imageLeaf.SetShadow(((Gauge)RelatedGauge).ShadowProvider);

            Needle needleToRotateWith = GetNeedleToRotateWith();
            if(needleToRotateWith != null)
            {
                // Places the leaf at a radial point with first component 0 and second component
                // equal to the scale coordinate of the needle's ValueDisplayed, so the cap follows
                // the needle.
                imageLeaf.RadialLocation = new RadialPoint(0f, m_scale.GetCoordinate(needleToRotateWith.ValueDisplayed));

                // Create a second image for the light effect. This second image has the same properties
                // than the first one except:
                // - the location is (0,0), not taking into account the needle value
                // - only this image shows the light effect
                var lightMasks = imageLeaf.Masks.GetSubset(VectorialEngine.MaskTypes.LightEffect);
                // A second leaf is added only if the image has light-effect masks; otherwise the
                // rotated leaf stays alone.
                if(lightMasks.Length != 0)
                {
                    // Hides the light effect on the rotating leaf so the highlight does not turn
                    // with the needle.
                    imageLeaf.Masks.SetXOrVisibility(VectorialEngine.MaskTypes.LightEffect, false);

                    // Second leaf from the same cached image: centered, same size, and showing
                    // only the light-effect masks.
                    ImageLeaf imageLeaf2 = (ImageLeaf)cachedImage.CreateLeaf(this, this);
                    imageLeaf2.RadialLocation = RadialPoint.Empty;
                    imageLeaf2.Size = imageLeaf.Size;
                    imageLeaf2.Masks.SetXOrVisibility(VectorialEngine.MaskTypes.LightEffect, true);
                    RootNode.Items.Add(imageLeaf2);
                }
            }
        }

        #endregion
        #endregion

        #region RadialCap members
        #region Items

        /// <summary>
        /// Gets or sets the style.
        /// </summary>
        /// <value>The style.</value>
        [EldevexCategory(EldevexCategoryType.Appearance),
            NotifyParentProperty(true),
            Editor("DravoTec.Designer.Gauge.StyleEditor,DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)),
            EldevexDescription("RadialCap.Style")]
        public RadialCapStyle RadialCapStyle
        {
            // Unlike Size, this getter goes through the manager, which can supply s_defaultStyle.
            get { return Properties.Get(m_radialCapStyle, PropertyIndex.RadialCapStyle, s_defaultStyle); }

            set
            {
                // The manager records the property as set and returns the value to store. The
                // gauge is then invalidated so the new style is drawn.
                m_radialCapStyle = Properties.Set(value, PropertyIndex.RadialCapStyle);
                InvalidateGauge();
            }
        }

        /// <summary>
        /// Legacy alias that forwards both ways to RadialCapStyle.
        /// </summary>
        [Obsolete("Property Style is obsolete. Use RadialCapStyle instead.", false)]
        [Browsable(false)]
        public RadialCapStyle Style
        {
            get { return this.RadialCapStyle; }
            set { this.RadialCapStyle = value; }
        }

        /// <summary>
        /// Always false, so the designer never writes the alias; the value is saved only through
        /// RadialCapStyle.
        /// </summary>
        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeStyle()
        {
            return false;
        }

        ///<summary>
        /// The size ratio of the cap.
        ///</summary>
        [EldevexCategory(EldevexCategoryType.Layout),
            NotifyParentProperty(true),
        
            EldevexDescription("RadialCap.Size"),
        Percentage(0.02f, 0.3f),

        #region Designer generated attributes section

            Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor)), DefaultValue(c_defaultSize)

        #endregion

        ]
        public float Size
        {
            get { return m_size; }
            set
            {
                // Only zero and negative values are rejected here. The Percentage range is a
                // designer hint, so a value such as 0.5 set from code is accepted.
                if(value <= 0) throw new ArgumentException("The size ratio should be greater than zero.");
                m_size = Properties.Set(value, PropertyIndex.Size);
                InvalidateGauge();
            }
        }
        #endregion
        #region Utility

        private void Repaint()
        {
            InvalidateGauge();
        }

        #endregion

        #endregion

        #region IPropertyManagerContainer

        /// <summary>
        /// Returns no nested containers, since the cap holds no child property managers.
        /// </summary>
        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            // Saves this manager's state at the given level and index, then lets the base class
            // continue at the next level with index 0. The set and dirty flags are OR-ed with this
            // manager's own.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
            isAnyPropertySet |= Properties.IsAnySet;
            isAnyPropertyDirty |= Properties.IsAnyDirty;
        }

        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index,
            bool reverseOperations)
        {
            // Restores in the same level order that ResolveNestedProperties wrote, so the reader
            // stays aligned.
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }

        /// <summary>
        /// Resets the dirty.
        /// </summary>
        protected override void ResetDirty()
        {
            base.ResetDirty();
            Properties.ResetDirty();
        }

        /// <summary>
        /// Makes the set dirty.
        /// </summary>
        protected override void MakeSetDirty()
        {
            base.MakeSetDirty();
            Properties.MakeSetDirty();
        }
        #endregion

        #region IPersistable

        /// <summary>
        /// Saves to the specified writer, to be stored in the output stream.
        /// </summary>
        /// <param name="writer"> </param>
        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer)
        {
            base.Save(writer);
            Properties.Save(writer);
            // Each property is written only when the manager says it should be serialized for this
            // writer.
            if(Properties.ShouldSerialize(writer, PropertyIndex.RadialCapStyle))
                writer.WriteObject("RadialCapStyle", m_radialCapStyle, typeof (RadialCapStyle));
            if(Properties.ShouldSerialize(writer, PropertyIndex.Size))
                writer.Write("Size", m_size);
        }

        /// <summary>
        /// Loads from the specified reader, from the input stream.
        /// It replaces the previous content of the object - no clean is performed, so any missing content would result in a previous reference being kept.
        /// </summary>
        /// <param name="reader"> </param>
        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader)
        {
            base.Load(reader);
            Properties.Load(reader);
            IPersistBase pers = reader;
            // reset is true when the reader's style lacks ClearOnRead. In that case a property
            // that is not read falls back to its reset value instead of keeping its current one.
            bool reset = (pers.Style & PersistableStyle.ClearOnRead) == 0;
            bool objReaded = false;
            if(Properties.ShouldSerialize(reader, PropertyIndex.RadialCapStyle))
            {
                // Passes the current style as the default. objReaded reports whether the stream
                // held a value.
                RadialCapStyle o = (RadialCapStyle)reader.ReadObject("RadialCapStyle", m_radialCapStyle, typeof (RadialCapStyle), out objReaded);
                if(objReaded) m_radialCapStyle = Properties.Set(o, PropertyIndex.RadialCapStyle);
            }
            if(reset && !objReaded)
                ResetRadialCapStyle();
            // Cleared so a successful style read cannot stop Size from being reset.
            objReaded = false;
            if(Properties.ShouldSerialize(reader, PropertyIndex.Size))
            {
                float o = 0;
                objReaded = reader.Read("Size", ref o);
                if(objReaded) m_size = Properties.Set(o, PropertyIndex.Size);
            }
            if(reset && !objReaded)
                ResetSize();
        }

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeRadialCapStyle()
        {
            return Properties.IsSet(PropertyIndex.RadialCapStyle);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetRadialCapStyle()
        {
            // Clears the set flag and stores the value the manager returns for
            // default(RadialCapStyle), then repaints.
            m_radialCapStyle = Properties.Reset(PropertyIndex.RadialCapStyle, default(RadialCapStyle)); Repaint();
        }

        [Obfuscation(Exclude = true)]
        private bool ShouldSerializeSize()
        {
            return Properties.IsSet(PropertyIndex.Size);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetSize()
        {
            // Clears the set flag, restores the 0.1 ratio, and repaints.
            m_size = Properties.Reset(PropertyIndex.Size, c_defaultSize); Repaint();
        }
        #endregion
    }
}
