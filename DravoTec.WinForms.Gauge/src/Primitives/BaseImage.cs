namespace DravoTec.WinForms.Gauge.Primitives {
    using System.Globalization;

    using DravoTec.WinForms.Gauge;
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.Designer.Services;
    using DravoTec.WinForms.Gauge.HitDetection;
    using DravoTec.WinForms.Gauge.Tree;
    using DravoTec.WinForms.Gauge.VectorialEngine;

    using SysaVo.WinForms;
    using SysaVo.WinForms.Internal;
    using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;

    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Design;
    using System.IO;
    using System.Windows.Forms;

    /// <summary>Represents a generic image displayed in the gauge.</summary>
    /// <remarks>This is an abstract class. Real graphics file manipulation is carried out by the various subtypes:
    /// <see cref="VectorImage"/> or <see cref="BitmapImage"/>.</remarks>
    [DefaultProperty("ImageUrl")]
    [TypeConverter(typeof(ImageTypeConverter))]
    [Editor("DravoTec.Designer.Gauge.BaseImageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
    public abstract class BaseImage: Annotation, IRotatable, IHitTestTarget, IElement, IGaugeServiceProviderContainer, ISizeable, IDisposable, IPropertyManagerContainer {

        /// <summary>
        /// Default width used when SizeMode is Custom, in the same units as the gauge user bounding
        /// box; the Size attribute range runs from 0.1 to 2.0.
        /// </summary>
        private const float c_defaultSize = 0.3f;

        private const string c_defaultToolTip = "";

        private const ImageSizeMode c_defaultSizeMode = ImageSizeMode.Normal;

        private ImageSizeMode m_sizeMode;

        private float m_size = c_defaultSize;

        private string m_toolTip = c_defaultToolTip;

        /// <summary>
        /// This manager tracks which of ToolTipPrivate, SizeMode and Size were set or dirtied; the
        /// indices in PropertyIndex must match the order of PropertyNames.
        /// </summary>
        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

        internal abstract GraphicalLeaf CreateLeaf(UpdateEventArgs e);

        internal abstract bool IsNullImage {
            get;
        }

        internal abstract PointF GetLeafCenter(SizeF relativeSize);

        /// <summary>Releases the resources used by the <b>BaseImage</b>.</summary>
        public abstract void Dispose();

        /// <summary>Initializes the image properties with the specified content array.</summary>
        /// <param name="content">The content array containing an image.</param>
        protected abstract void LoadFromContent(byte[] content);

        /// <summary>Initializes a new empty <b>BaseImage</b> object.</summary>
        protected BaseImage() {
        }

        /// <summary>Initializes a new instance of the <b>BaseImage</b> class by specifying a stream.</summary>
        /// <param name="stream">Stream containing an image.</param>
        /// <exception cref="ArgumentNullException">The <paramref name="stream"/> parameter is null.</exception>
        protected BaseImage(Stream stream) {
            // The base constructor runs LoadFromContent before the subclass constructor body and
            // its field initializers have run, so overrides must not rely on state set there.
            LoadFromStream(stream);
        }

        /// <summary>Initializes a new instance of the <b>BaseImage</b> class by specifying a content array.
        /// </summary>
        /// <param name="content">The byte array containing an image.</param>
        /// <exception cref="ArgumentNullException">The <paramref name="content"/> parameter is null.</exception>
        protected BaseImage(byte[] content) {
            // Same ordering rule as the stream constructor: the subclass override runs on a partly
            // built object.
            LoadFromContent(content);
        }

        /// <summary>Initializes a new instance of the <b>BaseImage</b> class by specifying the path to the image
        /// file.</summary>
        /// <param name="imagePath">The path to the image file to load.</param>
        /// <exception cref="System.ArgumentNullException">imagePath is null.</exception>
        protected BaseImage(string imagePath) {
            if (imagePath == null) {
                throw new ArgumentNullException("imagePath");
            }
            // A missing file raises ArgumentException from LoadFromFile rather than
            // FileNotFoundException.
            this.LoadFromFile(this.GetSystemFilePath(imagePath));
        }

        string IHitTestTarget.ToolTip {
            get { return ToolTipPrivate; }
            set {
                if (value == null) {
                    // Null is rejected here, yet ResetToolTipPrivate stores null, so the getter
                    // can still return null.
                    throw new ArgumentNullException();
                }
                ToolTipPrivate = value;
            }
        }

        private string ToolTipPrivate {
            get {
                return this.m_toolTip;
            }
            set {
                this.m_toolTip = this.Properties.Set<string>(value, PropertyIndex.ToolTipPrivate);
            }
        }

        string IHitTestTarget.DisplayedToolTip {
            get { return GaugeUtils.DisplayedToolTip(this); }
        }

        /// <summary>Gets the physical size of the image.</summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public virtual Size PhysicalSize {
            get {
                if (IsNullImage)
                    return System.Drawing.Size.Empty;
                // Reached only when a subclass has an image but gives no size of its own; both
                // shown subclasses override this and fall back here only when empty.
                throw new NotSupportedException();
            }
        }

        /// <summary>Gets the physical width of the image.</summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public int PhysicalWidth {
            get { return PhysicalSize.Width; }
        }

        /// <summary>Gets the physical height of the image.</summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int PhysicalHeight {
            get { return PhysicalSize.Height; }
        }

        /// <summary>Gets or sets how the image is sized.</summary>
        [RefreshProperties(RefreshProperties.All)]
        [NotifyParentProperty(true)]
        [EldevexCategory(EldevexCategoryType.Layout)]
        [DefaultValue(ImageSizeMode.Normal)]
        [EldevexDescription("BaseImage.SizeMode")]
        public ImageSizeMode SizeMode {
            get {
                return this.m_sizeMode;
            }
            set {
                AutoEnum.ValidateImageSizeMode(value);
                // Validation runs before the value is recorded, so an undefined enum value leaves
                // both the field and the manager state unchanged.
                this.m_sizeMode = this.Properties.Set<ImageSizeMode>(value, PropertyIndex.SizeMode);
                this.InvalidateGauge();
            }
        }

        private void Repaint() {
            InvalidateGauge();
        }

        internal override void rootNode_Update(object sender, UpdateEventArgs e) {
            // The leaf list is cleared first so a hidden or empty image draws nothing rather than
            // a stale leaf from the last update.
            RootNode.Items.Clear();
            if (!Visible) {
                return;
            }
            if (this.IsNullImage) {
                return;
            }
            GraphicalLeaf leaf = CreateLeaf(e);
            RootNode.Items.Add(leaf);
            // The leaf size is set after it joins the tree and before the base update, which reads
            // the populated tree.
            leaf.Size = ComputeAppliedWidth(e);

            base.rootNode_Update(sender, e);
        }

        /// <summary>Get the angle applied to the image.</summary>
        protected override float AppliedAngle {
            get {
                // Stretch fills the bounding box, so rotation is ignored for it; vertical gauges
                // then turn every image back by a quarter turn, e.g. Angle 30 gives -60.
                float angle = this.SizeMode != ImageSizeMode.Stretch ? this.Angle : 0.0f;
                if (RelatedGauge.RenderingSystem.Orientation == Customization.Orientation.Vertical) {
                    angle -= 90;
                }
                return angle;
            }
        }

        /// <summary>Gets or sets the width of an image in pixels.</summary>
        /// <remarks>This value must be passed to the <a>Gauge.Size</a> property with a 
        /// value greater or equal to <b>0.1f</b> and less or equal to <b>2.0f</b>.
        /// The default value is <b>0.3f</b>.</remarks>
        ///
        /// <exception cref="ArgumentException">The specified width 
        /// is less than or equal to zero.</exception>
        [EldevexDescription("BaseImage.Size")]
        [Percentage(0.1f, 2.0f)]
        [NotifyParentProperty(true)]
        [EldevexCategory(EldevexCategoryType.Layout)]
        [DefaultValue(c_defaultSize)]
        [Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
        public float Size {
            get { return m_size; }
            set {
                // Only zero and negative values are refused; values outside the 0.1 to 2.0 editor
                // range are accepted from code.
                if (value <= 0) {
                    throw new ArgumentException("The width of an image should be greater than zero.");
                }
                this.m_size = this.Properties.Set<float>(value, PropertyIndex.Size);
                this.InvalidateGauge();
            }
        }

        /// <summary>
        /// Returns width only; height follows from ComputeImageRatio. Normal converts the image
        /// pixel width through the current transform, Stretch takes the whole bounding box width,
        /// and Custom uses Size.
        /// </summary>
        private float ComputeAppliedWidth(UpdateEventArgs e) {
            float width;
            switch (SizeMode) {
                case ImageSizeMode.Normal:
                    width = ShareUtils.ComputePixelSize(this.PhysicalWidth, e.Transform);
                    break;
                case ImageSizeMode.Stretch:
                    width = RelatedGauge.RenderingSystem.UserBoundingBox.Width;
                    break;
                default:
                    width = Size;
                    break;
            }
    
            return width;
        }
    
        /// <summary>
        /// Height divided by width. Stretch uses the gauge box ratio, so a 200 by 100 box gives
        /// 0.5; other modes keep the image aspect, so a 40 by 80 image gives 2.0. An empty image
        /// gives 0/0, which is NaN in float.
        /// </summary>
        protected float ComputeImageRatio() {
        
            float disp;
                    switch (SizeMode) {

                    case ImageSizeMode.Stretch:
                    RectangleF boundingBox =this.RelatedGauge.RenderingSystem.UserBoundingBox;
                    float gaugeRatio = boundingBox.Height / this.RelatedGauge.RenderingSystem.UserBoundingBox.Width;
                
                    disp = gaugeRatio;

                    break;

                    default:
                    disp = (float)PhysicalHeight / (float)PhysicalWidth;
                    break;

                }
            return disp;
        }
        
        internal override Aligner CreateAligner(UpdateEventArgs e) {
            float width = ComputeAppliedWidth(e);

            // An empty image gets a zero size and origin so it takes no room in layout; the ratio
            // is not computed for it.
            SizeF relativeSize = IsNullImage ? SizeF.Empty : new SizeF(width, width * ComputeImageRatio());

            Aligner aligner = new Aligner(
                this, relativeSize,
                IsNullImage ? (PointF) Point.Empty : GetLeafCenter(relativeSize));

            // A stretched image covers the whole box, so its docking is forced to the centre
            // whatever alignment was set.
            if (SizeMode == ImageSizeMode.Stretch) {
                aligner.OverrideDocking(ContentAlignment.MiddleCenter);
            }

            return aligner;
        }

        internal override GaugeInnerElement InnerElementType {
            get { return GaugeInnerElement.Image; }
        }

        private FileInfo GetSystemFilePath(string imagePath) {
            return new FileInfo(imagePath);            
        }

        private void LoadFromStream(Stream stream) {
            if (stream == null) {
                throw new ArgumentNullException("stream");
            }
            // Rewinding means a stream already read to the end still loads in full; the stream
            // must therefore be seekable.
            stream.Position = 0;
            // Disposing the reader also closes the caller's stream. Length is cast to int, so
            // content over 2 GB cannot be read in one call.
            using (BinaryReader reader = new BinaryReader(stream)) {
                byte[] content = reader.ReadBytes((int)stream.Length);
                LoadFromContent(content);
            }
        }

        private void LoadFromFile(FileInfo imagePath) {
            if (imagePath == null) {
                throw new ArgumentNullException("imagePath");
            }
            if (!imagePath.Exists) {
                throw new ArgumentException(
                    string.Format(
                        CultureInfo.CurrentCulture, "The file \"{0}\" does not exist.", imagePath.FullName),
                    "imagePath");
            }
            using (FileStream stream = imagePath.OpenRead()) {
                LoadFromStream(stream);
            }
        }

        private PropertyManager.ContainerCollection GetPropertyManagerContainers() {
            return null;
        }

        /// <summary>
        /// Performs work to resolve state of "save-once-for-all" properties.
        /// </summary>
        [CLSCompliant(false)]
        protected override void ResolveNestedProperties(
            BinaryWriter savedPropertyManagers, int level, int index,
            bool reverseOperations,
            out bool isAnyPropertySet, out bool isAnyPropertyDirty) {

            // This level's state is written before the base level's, at level + 1;
            // RestorePropertyManagers must read in the same order.
            Properties.SaveState(savedPropertyManagers, level, index);
            base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations,
                out isAnyPropertySet, out isAnyPropertyDirty);
            // Set and dirty flags combine this level with every base level, so any level being set
            // marks the whole object.
            isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
            isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
        }

        /// <summary>Restore state of PropertyManagers from serialized stream.</summary>
        [CLSCompliant(false)]
        protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers,
            int level, int index, bool reverseOperations) {
            // Mirrors ResolveNestedProperties: this level first, then the base at level + 1 and
            // index 0.
            Properties.RestoreFromState(savedPropertyManagers, level, index);
            base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
        }

        /// <summary>Resets dirty state of all properties to default.</summary>
        protected override void ResetDirty() {
            base.ResetDirty();
            Properties.ResetDirty();
        }

        /// <summary>Makes all assigned properties dirty.</summary>
        protected override void MakeSetDirty() {
            base.MakeSetDirty();
            Properties.MakeSetDirty();
        }

        /// <summary>
        /// Saves the state of this object to the specified writer.
        /// </summary>
        /// <param name="writer">The writer.</param>
        [CLSCompliant(false)]
        protected override void Save(IPersistWriter writer) {
            base.Save(writer);
    
            Properties.Save(writer);
            // Each property is written only when the manager says so, so defaults stay out of the
            // output.
            if (this.Properties.ShouldSerialize(writer, PropertyIndex.ToolTipPrivate)) {
                writer.Write("ToolTipPrivate", this.m_toolTip);
            }
            if (this.Properties.ShouldSerialize(writer, PropertyIndex.SizeMode)) {
                writer.WriteEnum("SizeMode", (uint)this.m_sizeMode, typeof(ImageSizeMode));
            }
            if (this.Properties.ShouldSerialize(writer, PropertyIndex.Size)) {
                writer.Write("Size", this.m_size);
            }
    
        }
    
        /// <summary>
        /// Loads the state of this object from the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        [CLSCompliant(false)]
        protected override void Load(IPersistReader reader) {
            base.Load(reader);
    Properties.Load(reader);
    // When bit 1 of the reader style is clear, any property missing from the input is reset to its
    // default instead of keeping its current value.
    bool resetLoad =
        ((int)reader.Style & 1) == 0;

    // The flag is cleared before each property so a previous read cannot hide a missing one.
    bool loaded = false;
            if (this.Properties.ShouldSerialize(reader, PropertyIndex.ToolTipPrivate)) {
                string propertyValue = null;
                loaded = reader.Read("ToolTipPrivate", ref propertyValue);
                if (loaded) {
                // Loaded values skip the public setters, so no validation runs and the gauge is
                // not invalidated.
                this.m_toolTip = this.Properties.Set<string>(propertyValue, PropertyIndex.ToolTipPrivate);
                }
            }
            if (resetLoad && !loaded) {
                this.ResetToolTipPrivate();
            }

            loaded = false;
            if (this.Properties.ShouldSerialize(reader, PropertyIndex.SizeMode)) {
                ImageSizeMode propertyValue =
                    (ImageSizeMode)reader.ReadEnum("SizeMode", typeof(ImageSizeMode), out loaded);
                if (loaded) {
                this.m_sizeMode = this.Properties.Set<ImageSizeMode>(propertyValue, PropertyIndex.SizeMode);
                }
            }
            if (resetLoad && !loaded) {
                this.ResetSizeMode();
            }

            loaded = false;
            if (this.Properties.ShouldSerialize(reader, PropertyIndex.Size)) {
                float propertyValue = default(float);
                loaded = reader.Read("Size", ref propertyValue);
                if (loaded) {
                this.m_size = this.Properties.Set<float>(propertyValue, PropertyIndex.Size);
                }
            }
            if (resetLoad && !loaded) {
                this.ResetSize();
            }
        }
        
    #region PropertyManager
    
        /// <summary>Defines properties indices.</summary>
        private static class PropertyIndex {
    
            /// <summary>Index of "ToolTipPrivate" property.</summary>
            public const int ToolTipPrivate = 0;
            /// <summary>Index of "SizeMode" property.</summary>
            public const int SizeMode = 1;
            /// <summary>Index of "Size" property.</summary>
            public const int Size = 2;
        }

        /// <summary>Holds names of the properties managed
        /// by <see cref="PropertyManager"/>.</summary>
        private static readonly string[] PropertyNames = new string[] {
            "ToolTipPrivate",
            "SizeMode",
            "Size"
        };
    
        /// <summary>
        /// Returns whether the <see cref="PropertyIndex.ToolTipPrivate">
        /// toolTipPrivate</see> property should be persisted.
        /// </summary>
        [System.Reflection.Obfuscation(Exclude = true)]
        private bool ShouldSerializeToolTipPrivate() {
            return this.Properties.IsSet(PropertyIndex.ToolTipPrivate);
        }
    
        /// <summary>Reset the value of the property to its default.</summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetToolTipPrivate() {
            // The default here is null, while the field starts as an empty string, so a reset
            // changes a fresh object's tool tip from empty to null.
            this.m_toolTip = this.Properties.Reset<string>(PropertyIndex.ToolTipPrivate, null);
            this.Repaint();
        }
    
        /// <summary>
        /// Returns whether the <see cref="PropertyIndex.SizeMode">
        /// sizeMode</see> property should be persisted.
        /// </summary>
        [System.Reflection.Obfuscation(Exclude = true)]
        private bool ShouldSerializeSizeMode() {
            return this.Properties.IsSet(PropertyIndex.SizeMode);
        }
    
        /// <summary>Reset the value of the property to its default.</summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetSizeMode() {
            this.m_sizeMode = this.Properties.Reset<ImageSizeMode>(PropertyIndex.SizeMode, c_defaultSizeMode);
            this.Repaint();
        }
    
        /// <summary>
        /// Returns whether the <see cref="PropertyIndex.Size">
        /// size</see> property should be persisted.
        /// </summary>
        [System.Reflection.Obfuscation(Exclude = true)]
        private bool ShouldSerializeSize() {
            return this.Properties.IsSet(PropertyIndex.Size);
        }
    
        /// <summary>Reset the value of the property to its default.</summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ResetSize() {
            this.m_size = this.Properties.Reset<float>(PropertyIndex.Size, c_defaultSize);
            this.Repaint();
        }
    
    #endregion
    
    }
}
