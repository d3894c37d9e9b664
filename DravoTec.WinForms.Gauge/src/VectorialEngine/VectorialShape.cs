/*
 * Defines the drawable shape of the vectorial engine and the objects around it. VectorialShape
 * pairs a GraphicsPath it owns with a state object that supplies flags, colours, pen, brush name,
 * masks and blending mode. Draw finds an optional mask, fills the path with a cached or newly made
 * brush, and then strokes it with a cached pen. The two collections hold shapes and states and
 * dispose them together. StopInfo is one gradient stop: it is read from an XML element's
 * attributes, persisted through a property manager, and turned into a colour adjusted for the
 * shape's opacity and blending mode.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections;
using System.Xml;
using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.VectorialEngine.Serialization;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	// VectorialShape
	internal class VectorialShape : IVectorialShape, IDisposable
	{
		// members
		readonly IVectorialShape		m_state;
		/// <summary>
		/// The shape owns this path and disposes it in Dispose, so the path must not be shared with
		/// anything that outlives the shape.
		/// </summary>
		readonly GraphicsPath			m_path;
		/// <summary>
		/// Copied from the state at construction and kept separately after that, so setting Visible
		/// never reaches the state object.
		/// </summary>
		bool							m_visible;
		/// <summary>
		/// Cached bounds. They start as an empty rectangle and are filled by the first read of
		/// Bounds.
		/// </summary>
		RectangleF						m_bounds;

		// .ctor
		public VectorialShape(IVectorialShape state, GraphicsPath path)
		{
            m_state = state;
            m_path = path;
            m_visible = state.Visible;
		}

		// IVectorialShape methods
		public VectorialShapeFlags Flags
		{
			get
			{
				return m_state.Flags;
			}
		}

        public PenState Pen
        {
            get
            {
                return m_state.Pen;
            }
        }

		public VectorialOpacity Opacity
		{
			get
			{
				return m_state.Opacity;
			}
		}

		public Color Color
		{
			get
			{
				return m_state.Color;
			}
		}

		public string BrushName
		{
			get
			{
				return m_state.BrushName;
			}
		}

		public MaskTypes Masks
		{
			get
			{
				return m_state.Masks;
			}
		}

		public string Id
		{
            get
            {
                return m_state.Id;
            }
        }

        public AdobeBlendingMode BlendingMode
        {
            get
            {
                return m_state.BlendingMode;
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

		public void Dispose()
		{
			m_path.Dispose();
		}

		/// <summary>
		/// The fill is painted before the stroke, so the outline lies on top. Brushes and pens are
		/// looked up in mainCache by shape or in maskCache by mask, and are created only when the
		/// lookup finds nothing.
		/// </summary>
		public void Draw(IGraphicsEx g, ShapeGdiCache mainCache, MaskGdiCache maskCache, MaskCollection masks, VectorialImage image)
		{
			Mask mask = null;
			if ( (Flags & VectorialShapeFlags.Mask) != 0 && maskCache != null && masks != null)
			{
                // With ShapeIndex set, masks are keyed by the shape's position in image.Shapes;
                // otherwise they are keyed by the shape itself.
                if ((Masks & MaskTypes.ShapeIndex) != 0)
                {
                    mask = masks[image.Shapes.IndexOf(this)];
                }
                else
                {
                    mask = masks[this];
                }
               

				// A hidden mask hides the whole shape, so neither fill nor stroke is drawn.
				if (mask != null && !mask.Visible)
				{
					return;
				}
			}

			Brush brush = null;
			// The mask's colour replaces the shape's only when the mask has a colour and the shape
			// has OwnBrush. Shapes with only GradientBrush, or with a colourless mask, fall
			// through to the main-cache branch below.
			if (mask != null && !mask.HasNoColor && (Flags & VectorialShapeFlags.OwnBrush) != 0)
			{
				brush = maskCache.GetCachedBrush(mask);
				if (brush == null)
				{
					byte alphaMask;
					// The mask's own transparency is used when it is defined; otherwise the
					// shape's opacity supplies the alpha.
					if (!mask.IsTransparencyDefined)
					{
						alphaMask = Opacity.AlphaTransparency;
					}
					else
					{
						alphaMask = mask.AlphaTransparency;
					}
					byte alpha = alphaMask;

					if (BrushName != null)
					{
						VectorialBrush brushInfo = image.FindBrush(BrushName);
						brush = brushInfo.CreateBrush(this, 255, mask, g);  // do not need to apply alpha due to fact that
																			// gradient brushes are not used as mask brushes
					}
					else
					{
						brush = new SolidBrush(Color.FromArgb(alpha, mask.Color));
					}

					maskCache.SetCachedBrush(mask, brush);
				}
			}
			else if ( ((Flags & VectorialShapeFlags.OwnBrush) != 0) || ((Flags & VectorialShapeFlags.GradientBrush) != 0))
			{
				brush = mainCache.GetCachedBrush(this);
				if (brush == null)
				{
					if (BrushName != null)
					{
						VectorialBrush brushInfo = image.FindBrush(BrushName);
						// A named brush is built by the image's brush definition for this shape;
						// without a name, a solid brush in the state colour is used.
						brush = brushInfo.CreateBrush(this, g);
					}
					else
					{
						brush = new SolidBrush(Color);
					}
					mainCache.SetCachedBrush(this, brush);
				}
            }
            if (brush != null)
            {
                g.PaintPath(brush, null, Path);
			}

            if (this.Pen != null)
            {
                Pen pen = null;
                // A coloured mask recolours the pen only when no fill brush was chosen. The pen
                // then takes the mask colour, uses the shape's opacity as alpha, and keeps the pen
                // state's thickness.
                if (mask != null && mask.Color != Color.Empty && brush == null)
                {
                    pen = maskCache.GetCachedPen(mask);
                    if (pen == null)
                    {
                        pen = maskCache.AddCachedPen(mask, Color.FromArgb(Opacity.AlphaTransparency, mask.Color), this.Pen.Thickness);
                    }
                }
                else
                {
                    pen = mainCache.GetCachedPen(this);
                    if (pen == null)
                    {
                        pen = mainCache.AddCachedPen(this, this.Pen.Color, this.Pen.Thickness);

                    }
                }
                g.PaintPath(null, pen, Path);
			}
		}

		public RectangleF Bounds
		{
			get 
			{
				// If the path's bounds are themselves empty, GetBounds runs again on every read.
				if (m_bounds.IsEmpty)
				{
					m_bounds = m_path.GetBounds();
				}

				return m_bounds;
			}
        }

        public GraphicsPath Path
		{
            get
            {
                return m_path;
            }
		}
	}

	// collections
	internal sealed class VectorialShapeCollection : CollectionBase, IDisposable
	{
        /// <summary>
        /// Once Dispose has set this, the indexer, IndexOf and Add throw ArgumentException.
        /// </summary>
        private bool m_dispose = false;

        public VectorialShapeCollection()
		{
		}

		public void Dispose()
		{
			// Disposes the path of every contained shape. Enumeration does not go through the
			// guarded members, so it still works after disposal.
			foreach (VectorialShape shape in this)
			{
				shape.Dispose();
			}
            m_dispose = true;
		}

		public VectorialShape this[int index]
		{
			get
			{
                if (m_dispose)
                {
                    throw new ArgumentException("The collection has already been disposed.");
                }

                return (VectorialShape) List[index];
			}
        }

		public int IndexOf (VectorialShape shape)
		{
            if (m_dispose)
            {
                throw new ArgumentException();
            }
            return List.IndexOf(shape);
		}

		public int Add(VectorialShape shape)
		{
            if (m_dispose)
            {
                throw new ArgumentException();
            }
            return List.Add(shape);
		}
	}

	internal sealed class VectorialShapeStateCollection : CollectionBase, IDisposable
	{
		public VectorialShapeStateCollection()
		{
		}

		public void Dispose()
		{
			// Disposes every state. Unlike VectorialShapeCollection, nothing is blocked
			// afterwards.
			foreach (IVectorialShapeState shape in this)
			{
				shape.Dispose();
			}
		}

		public IVectorialShapeState this[int index]							{ get { return (IVectorialShapeState) List[index]; } }

		public int		Add(IVectorialShapeState factory)						{ return List.Add(factory); }
	}

	[System.Reflection.Obfuscation(Exclude = true)]
	internal class StopInfo : IPersistable, IPropertyManagerContainer
	{
		// members
		float m_offset;
		Color m_color;
		VectorialOpacity m_opacity;

		static class PropertyIndex
		{
			public const int Offset = 0;
			public const int Color = 1;
			public const int Opacity = 2;
		}

		static readonly string[] PropertyNames = new string[]
			{
				"Offset",
				"Color",
				"Opacity",
			};
		PropertyManager Properties = new PropertyManager(PropertyNames);

		/// <summary>
		/// The defaults are offset 0, black and full opacity, each passed through the property
		/// setters and so through Properties.Set.
		/// </summary>
		public StopInfo() : this(0f, Color.Black, VectorialOpacity.FullOpacity)
		{
		}

		// .ctor
        public StopInfo(float offset, Color color, VectorialOpacity opacity)
		{
			this.Offset = offset;
			this.Color = color;
			this.Opacity = opacity;
		}

		/// <summary>
		/// The default constructor runs first, so attributes missing from the element keep those
		/// defaults.
		/// </summary>
		public StopInfo(XmlReader xmlReader, GroupInfo groupInfo) : this()
		{
			if (xmlReader.MoveToFirstAttribute())
			{
                Process(xmlReader, groupInfo);

				// Moves past the stop element and onto the next content node. An element with no
				// attributes leaves the reader where it was.
				xmlReader.Read();
				xmlReader.MoveToContent();
			}
		}

		private void Process(XmlReader xmlReader, GroupInfo groupInfo)
		{
			do
			{
				// Attributes other than offset and style are ignored.
				string attName = xmlReader.Name;
				string value;

				switch (attName)
				{
					case "offset":
						// Uses the invariant culture, so offsets such as "0.5" read the same in
						// every culture.
						this.Offset = float.Parse(xmlReader.Value, System.Globalization.CultureInfo.InvariantCulture);
						break;
					case "style" :
						value = xmlReader.Value;
						this.Color = EngineUtils.ColorFromString(EngineUtils.GetStyleValue(value, "stop-color:"));
						// stop-opacity is optional inside the style; without it the opacity keeps
						// its current value.
						string opacity = EngineUtils.GetStyleValue(value, "stop-opacity:");
						if (opacity != null)
						{
							this.Opacity = new VectorialOpacity(float.Parse(opacity, System.Globalization.CultureInfo.InvariantCulture));
						}
						break;
				}

			} while (xmlReader.MoveToNextAttribute());
		}

		public float Offset
		{
			get
			{
				return m_offset;
			}
			set
			{
                // Each setter goes through Properties.Set, so values set by XML parsing or by
                // callers are handled the same way as loaded ones.
                m_offset = Properties.Set(value, PropertyIndex.Offset);
			}
		}

		public Color Color
		{
			get
			{
				return m_color;
			}
			set
			{
                m_color = Properties.Set(value, PropertyIndex.Color);
			}
		}

		public VectorialOpacity Opacity
		{
			get
			{
				return m_opacity;
			}
			set
			{
                m_opacity = Properties.Set(value, PropertyIndex.Opacity);
			}
		}

		/// <summary>
		/// Multiply and Screen use only the stop's blue channel and the shape's opacity. With shape
		/// opacity 0.5 and blue 55, Multiply gives black at alpha 0.5 × 200 = 100, and Screen gives
		/// white at alpha 0.5 × 55 = 27 after the byte cast truncates. Otherwise the stop keeps its
		/// RGB and its alpha is stop opacity × shape opacity × 255, for example 0.5 × 0.8 × 255 =
		/// 102.
		/// </summary>
		public Color AdjustColor(VectorialShape shape)
		{
			switch (shape.BlendingMode)
			{
				case AdobeBlendingMode.Multiply:
					return Color.FromArgb((byte) (shape.Opacity.Value * (255 - m_color.B)), Color.Black);
				case AdobeBlendingMode.Screen:
					return Color.FromArgb((byte) (shape.Opacity.Value * m_color.B), Color.White);
				default:
					// Normal (obviously not really honoring Normal but will have to do as it is).
					return Color.FromArgb((byte) (m_opacity.Value * shape.Opacity.Value * 255f), m_color);
			}
		}

		// PropertyManager utilities
        private PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            // no nested containers, no need to overload this method
            return null;
        }

        /// <summary>
        /// This is protected virtual so a derived stop can extend what is saved. The explicit
        /// interface member forwards here, so an override also runs for calls made through
        /// IPropertyManagerContainer.
        /// </summary>
        protected virtual void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index,
                                                       bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            Properties.SaveState(savedPropertyManagers, level, index);

            isAnyPropertySet = Properties.IsAnySet;
            isAnyPropertyDirty = Properties.IsAnyDirty;
        }

        // members of the IPropertyManager interface

        void IPropertyManagerContainer.ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index,
                                                               bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
        }

        protected virtual void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            Properties.RestoreFromState(savedPropertyManagers, level, index);
        }

        void IPropertyManagerContainer.RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index,
                                                         bool reverseOperations)
        {
            this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        protected virtual void ResetDirty()
        {
            Properties.ResetDirty();
        }

        void IPropertyManagerContainer.ResetDirty()
        {
            this.ResetDirty();
        }

        protected virtual void MakeSetDirty()
        {
            Properties.MakeSetDirty();
        }

        void IPropertyManagerContainer.MakeSetDirty()
        {
            this.MakeSetDirty();
        }

        // IPersite methods
        void IPersistable.Save(IPersistWriter writer)
        {
            this.Save(writer);
        }

        /// <summary>
        /// Each value is written only when the manager allows it for this writer, under the same
        /// key that Load reads.
        /// </summary>
        protected virtual void Save(IPersistWriter writer)
        {
            bool useWriteStyle = false;

            if (useWriteStyle)
            {
                return;
            }

            this.Properties.Save(writer);
            PersistableStyle style = writer.Style;

            if (Properties.ShouldSerialize(writer, PropertyIndex.Offset))
            {
                writer.Write("Offset", this.m_offset);
            }

            if (Properties.ShouldSerialize(writer, PropertyIndex.Color))
            {
                writer.Write("Color", m_color);
            }

            if (Properties.ShouldSerialize(writer, PropertyIndex.Opacity))
            {
                writer.Write("Opacity", this.m_opacity);
            }
        }

        void IPersistable.Load(IPersistReader reader)
        {
            this.Load(reader);
        }

        protected virtual void Load(IPersistReader reader)
        {
            bool useReadStyle = false;

            if (useReadStyle)
            {
                return;
            }

            this.Properties.Load(reader);
            PersistableStyle style = reader.Style;
            
            
            // When the reader style lacks UseDefault, any value that was skipped or failed to read
            // is reset: offset to 0, colour to Color.Empty and opacity to
            // default(VectorialOpacity). These are not the constructor's black and full opacity.
            bool useDefault = (style & PersistableStyle.UseDefault) == 0;
			bool readSuccessful;

			readSuccessful = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Offset))
			{
				float tmp = 0;
				readSuccessful = reader.Read("Offset", ref tmp);
				if (readSuccessful)
				{
					m_offset = Properties.Set(tmp, PropertyIndex.Offset);
				}
			}

			if (useDefault && !readSuccessful)
			{
				this.ResetOffset();
			}

			readSuccessful = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Color))
			{
				Color tmp = new Color();
				readSuccessful = reader.Read("Color", ref tmp);
				if (readSuccessful)
				{
					m_color = Properties.Set(tmp, PropertyIndex.Color);
				}
			}

			if (useDefault && !readSuccessful)
			{
				this.ResetColor();
			}

			readSuccessful = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Opacity))
			{
				VectorialOpacity tmp = new VectorialOpacity();
				readSuccessful = reader.Read("Opacity", ref tmp);
				if (readSuccessful)
				{
					m_opacity = Properties.Set(tmp, PropertyIndex.Opacity);
				}
			}

			if (useDefault && !readSuccessful)
			{
				this.ResetOpacity();
			}

        }

		[System.Reflection.Obfuscation(Exclude = true)]
		bool ShouldSerializeOffset()
        {
            // Reports whether Offset is marked as set, and is paired with ResetOffset by name.
            return Properties.IsSet(PropertyIndex.Offset);
        }
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void ResetOffset()
        {
            this.m_offset = Properties.Reset<float>(PropertyIndex.Offset, default(float));
        }


		[System.Reflection.Obfuscation(Exclude = true)]
		bool ShouldSerializeColor()
        {
            return Properties.IsSet(PropertyIndex.Color);
        }
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void ResetColor()
        {
            this.m_color = Properties.Reset<Color>(PropertyIndex.Color, Color.Empty);
        }


		[System.Reflection.Obfuscation(Exclude = true)]
		bool ShouldSerializeOpacity()
        {
            return Properties.IsSet(PropertyIndex.Opacity);
        }
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void ResetOpacity()
        {
            // Resets to default(VectorialOpacity), not to the VectorialOpacity.FullOpacity the
            // constructor uses.
            this.m_opacity = Properties.Reset<VectorialOpacity>(PropertyIndex.Opacity, default(VectorialOpacity));
        }
	}
}
