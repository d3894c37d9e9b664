namespace DravoTec.WinForms.Gauge {
    using DravoTec.WinForms.Gauge.Customization;
    using DravoTec.WinForms.Gauge.Designer;
    using DravoTec.WinForms.Gauge.HitDetection;
    using DravoTec.WinForms.Gauge.Internal;
    using DravoTec.WinForms.Gauge.Tree;
    using DravoTec.WinForms.Gauge.VectorialEngine;
	using DravoTec.WinForms.Gauge.Primitives;
	using SysaVo.WinForms;
	using SysaVo.WinForms.Internal;
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Drawing.Design;
	using System.IO;

    /// <summary>Represents an optimized, vectorial image.</summary>
    [DefaultProperty("Content")]
    public sealed class VectorImage: BaseImage {
        private VectorialImageState m_state;

    	/// <summary>
    	/// Built lazily from ImageState and dropped by Dispose, so each content load rebuilds it.
    	/// </summary>
    	private CachedImage m_cachedImage;

    	private byte[] m_content;

        /// <summary>Initializes a new instance of the <b>VectorImage</b> class by specifying a content array.</summary>
        /// <param name="content">The content array containing an image.</param>
        /// <exception cref="ArgumentNullException">The <paramref name="content"/> parameter is null.</exception>
        public VectorImage(byte[] content) : base(content) {            
        }

        /// <summary>Initializes a new empty <b>VectorImage</b> object.</summary>
        /// <overloads>Initializes a new instance of the <see cref="VectorImage"/> class.</overloads>
        public VectorImage() {
        }
        
        /// <summary>Initializes a new instance of the <b>VectorImage</b> class by specifying the path to the image file.
        /// </summary>
        /// <param name="imagePath">The path to the image file to load.</param>
        /// <exception cref="ArgumentNullException">The <b>imagePath</b> parameter is null.</exception>
        public VectorImage(string imagePath) : base(imagePath) {
        }

        /// <summary>Initializes a new instance of the <b>VectorImage</b> class by specifying a stream.</summary>
        /// <param name="stream">A vectorial image file stream.</param>
        /// <exception cref="ArgumentNullException">The <paramref name="stream"/> parameter is null.</exception>
        public VectorImage(Stream stream) : base(stream) {            
        }

        /// <summary>Gets or sets the image content as a byte array.</summary>
        /// <value>The image content as a byte array.</value>
        [EldevexCategory(EldevexCategoryType.Appearance)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [TypeConverter(typeof(VectorImageContentTypeConverter))]
        [NotifyParentProperty(true)]
        [EldevexDescription("VectorImage.Content")]
        [Editor("DravoTec.Designer.Gauge.ImageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
        public byte[] Content {
            get {
                if (m_content == null) {
                    return null;
                }
                // A copy is returned so callers cannot change the loaded bytes; each read
                // allocates a new array.
                return (byte[]) m_content.Clone();
            }
            set {
                // Setting null clears the image; malformed bytes throw InvalidOperationException
                // and leave the image empty.
                this.LoadFromContent(value);
                this.InvalidateGauge();
            }
        }

        // Only here as a hook for the serialization mechanism.
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public bool ShouldSerializeContent() {
            return Content != null;
        }

        /// <summary>
        /// Resets the image to its default. The default is a null image.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public void ResetContent() {
            Content = null;
        }

        /// <summary>Gets or sets the serialized content of the image.</summary>
        /// <value>The serialized content of the image.</value>
        /// <remarks><note type="caution">This auxiliary property is for advanced users only and is not intended
        /// to be exposed at design-time.</note></remarks>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Browsable(false)]
        public SerializedContent SerializedContent {
            get {
                byte[] content = Content;
                if (content == null) {
                    return null;
                }
                // Content is read a second time here, so two copies of the bytes are made.
                return new SerializedContent(this.Content);
            }
            set {
                if (value == null) {
                    this.Content = null;
                    return;
                }
                this.Content = value.Resource;
            }
        }

        // Only here as a hook for the serialization mechanism.
        [EditorBrowsable(EditorBrowsableState.Never)]
        [HiddenAPI]
        public bool ShouldSerializeSerializedContent() {
            return ShouldSerializeContent();
        }

        internal CachedImage CachedImage {
            get {
				if (this.m_cachedImage == null) {
					// Reading ImageState may load the content, so this can throw when the stored
					// bytes do not parse.
					this.m_cachedImage = new CachedImage(new StateMetaDataImage(this.ImageState));
				}
				return this.m_cachedImage;
            }
        }

		// Returns a non null value only if the image has content.
		internal VectorialImageState ImageState {
			get {
				if (this.m_state == null) {
					// Retries the load from stored bytes after the state was released by Dispose;
					// with no content the state stays null and IsNullImage is true.
					this.LoadFromContent(this.Content);
				}
				return this.m_state;
			}
        }

        /// <summary>Initializes the image properties with the specified content array.</summary>
        /// <param name="content">The content array containing an image.</param>
        protected override void LoadFromContent(byte[] content) {
            // Both the old state and the cache are released first, so a failed load never leaves
            // the previous image in use.
            Dispose();

            if (content == null) {
                m_content = null;
                return;
            }

            try {
                // The state is assigned before parsing, so the catch block must dispose it again
                // to avoid a half-loaded state.
                m_state = new VectorialImageState();
                using (MemoryStream stream = new MemoryStream(content)) {
                    using (StreamReader reader = new StreamReader(stream)) {
                        m_state.Load(reader);
                    }
                }
                // The bytes are stored only after a successful parse; on failure m_content keeps
                // whatever was there before.
                m_content = (byte[])content.Clone();
            } catch (Exception error) {
                Dispose();
                throw new InvalidOperationException(
                    ResourceStringProvider.Current.Format("SvgLoadingError", AssemblyInformationProvider.Current.Company),
                    error);
            }

        }

        internal override GraphicalLeaf CreateLeaf(UpdateEventArgs e) {
            return new ImageLeaf(this, new ColorState(Color.Empty), CachedImage);
        }

        internal override bool IsNullImage {
            get {
                return ImageState == null;
            }
        }

        internal override PointF GetLeafCenter(SizeF relativeSize) {
			// The vector leaf origin is the top-left corner, so the centre is half the width
			// across and half the height down, hence the negative Y.
			return new PointF(relativeSize.Width / 2, -relativeSize.Height / 2);
        }

        /// <summary>Gets the physical size of the image.</summary>
        /// <remarks>The physical size of a vectorial image is the size declared by its content,
        /// truncated to whole units.</remarks>
        public override Size PhysicalSize {
            get {
                if (this.ImageState != null) {
                    SizeF size = this.ImageState.Size;
                    // Fractional sizes are truncated, e.g. 12.8 by 7.5 becomes 12 by 7.
                    return new Size((int)size.Width, (int)size.Height);
                }
                return base.PhysicalSize;
            }
        }

        /// <summary>Releases the resources used by the <b>BaseImage</b>.</summary>
        public override void Dispose() {
            if (m_state != null) {
                m_state.Dispose();
                m_state = null;
            }

			if (this.m_cachedImage != null) {
				this.m_cachedImage.Dispose();
				this.m_cachedImage = null;
			}
        }
   
    }
}
