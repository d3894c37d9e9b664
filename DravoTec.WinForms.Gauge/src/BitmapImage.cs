namespace DravoTec.WinForms.Gauge {

    using DravoTec.WinForms.Gauge.Primitives;

    using DravoTec.WinForms.Gauge;
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.HitDetection;
    using DravoTec.WinForms.Gauge.Internal;
    using DravoTec.WinForms.Gauge.Tree;

    using SysaVo.WinForms;
    using SysaVo.WinForms.Internal;
	using System;
	using System.ComponentModel;
    using System.Drawing;
	using System.Drawing.Design;
    using System.IO;

    /// <summary>Represents a Bitmap image displayed in the gauge.</summary>
    /// <remarks><para>This class can handle several layout strategies for 
    /// <a>SizeMode</a> property:</para>
    /// <list type="bullet">
    /// <item><term>Normal</term><description> the image is displayed with its
    /// its real size. If the size of the <see cref="BaseImage.Size">image</see>
    /// is greater than the size of the gauge itself, then the image is covered
    /// by the gauge;</description></item>
    /// <item><term>Stretch</term><description> the image is displayed in order
    /// to have a width equals to the width of the gauge (and the height
    /// equals to the <b>ratio</b>, which is
    /// <code>(double)(This.Height/This.Width)</code>);</description></item>
    /// <item><term>Custom</term><description> the image is displayed with a
    /// width of <see cref="BaseImage.Size"/>, and the height based on the
    /// ratio: <code>this.Height/this.Width</code>.</description></item>
	/// </list></remarks>
	[DefaultProperty("Image")]
    public class BitmapImage : BaseImage, IPropertyManagerContainer {
    
        private Image m_image;

        private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

        /// <overloads>Initializes a new instance of the <see cref="BitmapImage"/> class.</overloads>
        /// <summary>Initializes a new empty <b>BitmapImage</b> object.</summary>
        public BitmapImage() {
        }

        /// <overloads>Initializes a new instance of the <see cref="BitmapImage"/> class.</overloads>
        /// <summary>Initializes a new <b>BitmapImage</b> object with the specified image.</summary>
        /// <param name="image">The image to display.</param>
        public BitmapImage(Image image) {
            Image = image;
        }

        /// <overloads>Initializes a new instance of the <see cref="BitmapImage"/> class.</overloads>
        /// <summary>Initializes a new instance of the <b>BitmapImage</b> class by specifying a stream.</summary>
        /// <param name="stream">A stream containing one of the supported image file type formats.</param>
        /// <exception cref="ArgumentNullException">The <paramref name="stream"/> parameter is null.</exception>
        public BitmapImage(Stream stream) : base(stream) {
        }

        /// <overloads>Initializes a new instance of the <see cref="BitmapImage"/> class.</overloads>
        /// <summary>Initializes a new instance of the <b>BitmapImage</b> class by specifying the path to the
        /// Bitmap file.</summary>
        /// <param name="imagePath">The path to the Bitmap file to load.</param>
        /// <exception cref="System.ArgumentNullException">The <paramref name="imagePath"/> parameter is null.</exception>
        public BitmapImage(string imagePath) : base(imagePath) {
        }
    
        protected override void LoadFromContent(byte[] content) {
            // The old bitmap is disposed and the field cleared; a null or unreadable
            // input then leaves no image.
            if (m_image != null) {
                m_image.Dispose();
                m_image = null;
            }
            
            if (content == null) {
                return;
            }
            try {
                // The stream stays open because GDI+ needs it for as long as the Bitmap lives.
                MemoryStream stream = new MemoryStream((byte[])content.Clone());
                m_image = new Bitmap(stream);
            } catch {
            }
        }
    
        internal override GraphicalLeaf CreateLeaf(UpdateEventArgs e) {
            // The ratio is passed so the leaf scales height from the width set later in
            // rootNode_Update.
            return new BitmapLeaf(this, Image, ComputeImageRatio());
        }

        internal override bool IsNullImage {
            get {
                return this.Image == null;
            }
        }

        internal override PointF GetLeafCenter(SizeF relativeSize) {
            // Bitmap leaves are placed from their centre, so no offset is applied.
            return PointF.Empty;
        }
    
    #region Public Properties and Methods
        
        /// <summary>Gets the physical size of the bitmap image.</summary>
        /// <remarks>Bitmap formats provide this information, so
        /// <a>PhysicalSize</a>, <a>PhysicalHeight</a> and <a>PhysicalWidth</a> 
        /// return the actual size of the image.</remarks>
        public override System.Drawing.Size PhysicalSize {
            get {
                if (this.Image != null) {
                    return Image.Size;
                }
                return base.PhysicalSize;
            }
        }

        /// <summary>Releases the resources used by the <b>BaseImage</b>.</summary>
        public override void Dispose() {
            if (m_image != null) {
                m_image.Dispose();
                m_image = null;
            }
        }

        /// <summary>Gets or sets the actual image.</summary>
        /// <remarks>Its default value is <c>null</c>. Setting a new image releases the previous one.</remarks>
        [EldevexDescription("BitmapImage.Image")]
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [NotifyParentProperty(true)]
		[Editor("DravoTec.Designer.Gauge.ImageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
        public Image Image {
            get { return m_image; }
            set {
                // The previous bitmap is disposed even when the caller still holds it, except
                // when the same instance is assigned again.
                if (!object.ReferenceEquals(m_image, value)) {
                    this.Dispose();
                }
                m_image = this.Properties.Set<Image>(value, PropertyIndex.Image);
				this.InvalidateGauge();
            }
        }
    
        #endregion		// Public Properties and Methods
    
    #region PropertyManager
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

        this.Properties.SaveState(savedPropertyManagers, level, index);
        base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations,
            out isAnyPropertySet, out isAnyPropertyDirty);
        isAnyPropertySet = isAnyPropertySet || this.Properties.IsAnySet;
        isAnyPropertyDirty = isAnyPropertyDirty || this.Properties.IsAnyDirty;
    }
    
    /// <summary>Restore state of PropertyManagers from serialized stream.</summary>
    [CLSCompliant(false)]
    protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers,
        int level, int index, bool reverseOperations) {
        this.Properties.RestoreFromState(savedPropertyManagers, level, index);
        base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations); 
    }
    
    /// <summary>Resets dirty state of all properties to default.</summary>
    protected override void ResetDirty() {
        base.ResetDirty();
        this.Properties.ResetDirty();
    }
    
    /// <summary>Makes all assigned properties dirty.</summary>
    protected override void MakeSetDirty() {
        base.MakeSetDirty();
        this.Properties.MakeSetDirty();
    }
    
    /// <summary>
    /// Saves the state of this object to the specified writer.
    /// </summary>
    /// <param name="writer">The writer.</param>
    [CLSCompliant(false)]
    protected override void Save(IPersistWriter writer) {
        base.Save(writer);
        
        this.Properties.Save(writer);
        if (this.Properties.ShouldSerialize(writer, PropertyIndex.Image)) {
            // The Image instance is written as is; how it is encoded depends on the writer.
            writer.Write("Image", this.m_image);
        }
        
    }
    
    /// <summary>
    /// Loads the state of this object from the specified reader.
    /// </summary>
    /// <param name="reader">The reader.</param>
    [CLSCompliant(false)]
    protected override void Load(IPersistReader reader) {
        base.Load(reader);
    
    this.Properties.Load(reader);

    // Bit 1 clear means a reset-style load: a missing Image is reset to null.
    bool resetLoad = 
    ((int)reader.Style & 1) == 0;

    bool loaded = false;
        if (this.Properties.ShouldSerialize(reader, PropertyIndex.Image)) {
            Image propertyValue = default(Image);
            loaded = reader.Read("Image", ref propertyValue);
            if (loaded) {
            // The old bitmap is not disposed when a loaded value replaces it.
            this.m_image = this.Properties.Set<Image>(propertyValue, PropertyIndex.Image);
            }
        }
        if (resetLoad && !loaded) {
            this.ResetImage();
        }
    }

    /// <summary>Defines properties indices.</summary>
    private static class PropertyIndex {

        /// <summary>Index of "Image" property.</summary>
        public const int Image = 0;
    }

    /// <summary>Holds names of the properties managed
    /// by <see cref="PropertyManager"/>.</summary>
    private static readonly string[] PropertyNames = new string[] {
        "Image"
    };

    /// <summary>
    /// Returns whether the <see cref="PropertyIndex.Image">
    /// image</see> property should be persisted.
    /// </summary>
    [System.Reflection.Obfuscation(Exclude = true)]
    private bool ShouldSerializeImage() {
        return this.Properties.IsSet(PropertyIndex.Image);
    }

    /// <summary>
    /// Resets the value of the <see cref="PropertyIndex.Image">
    /// image</see> property to its default.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void ResetImage() {
        // Unlike the Image setter, this neither disposes the old bitmap nor invalidates the gauge.
        m_image = Properties.Reset<Image>(PropertyIndex.Image, null);
    }

#endregion
    }

    /// <summary>
    /// Represents a legacy Bitmap image displayed in the gauge.
    /// Please use BitmapImage instead of this class.
    /// </summary>
    /// <remarks><para>This class can handle several layout strategies for 
    /// <a>SizeMode</a> property:</para>
    /// <list type="bullet">
    /// <item><term>Normal</term><description> the image is displayed with its
    /// its real size. If the size of the <see cref="BaseImage.Size">image</see>
    /// is greater than the size of the gauge itself, then the image is covered
    /// by the gauge;</description></item>
    /// <item><term>Stretch</term><description> the image is displayed in order
    /// to have a width equals to the width of the gauge (and the height
    /// equals to the <b>ratio</b>, which is
    /// <code>(double)(This.Height/This.Width)</code>);</description></item>
    /// <item><term>Custom</term><description> the image is displayed with a
    /// width of <see cref="BaseImage.Size"/>, and the height based on the
    /// ratio: <code>this.Height/this.Width</code>.</description></item></list></remarks>
    [System.Obsolete("GaugeImage is obsolete. Please use " + nameof(BitmapImage) + " instead.")]
    public sealed class GaugeImage : BitmapImage {

        /// <overloads>Initializes a new instance of the <see cref="GaugeImage"/> class.</overloads>
        /// <summary>Initializes a new <b>GaugeImage</b> object with the specified image.</summary>
        /// <param name="image">The image to display.</param>
        public GaugeImage(Image image) : base(image) {
        }

        /// <summary>Initializes a new and empty <b>GaugeImage</b> object.</summary>
        public GaugeImage() {
        }

    }
}
