/*
 * Holds the parsed, persistable state of an SVG-based vector image and turns it into a drawable
 * VectorialImage. Load reads SVG from a stream or an XmlDocument, and ReadXml walks it in a fixed
 * order: root width and height, then optional anchor metadata into PreferredLocation, then shapes
 * and gradient brushes into the Factories and Brushes collections, then two bounding boxes, one
 * widened by pens. Create builds a VectorialShape for each stored shape state, each with a fresh
 * path, and picks one of the two boxes. Scalar values go through a PropertyManager that tracks
 * which are set, and the IPersistable Save and Load pair writes and reads everything in one
 * matching order. PreferredLocationMetaDatum holds one anchor entry and has its own persistence.
 */
using global::System;
using global::System.Xml;
using global::System.ComponentModel;
using global::System.IO;
using global::System.Drawing;
using global::System.Collections;
using global::System.Collections.Generic;
using global::System.Drawing.Drawing2D;
using global::System.Diagnostics;
using global::System.Globalization;
using global::DravoTec.WinForms.Gauge.VectorialEngine.Readers;
using global::DravoTec.WinForms.Gauge.VectorialEngine.Serialization;
using global::SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.VectorialEngine
{
	/// <summary>
	/// This class contain the serializable state of vectorial imaged based svg.
	/// </summary>
	[global::System.Reflection.Obfuscation(Exclude = true)]
	internal class VectorialImageState : global::System.IDisposable, global::SysaVo.WinForms.Internal.IPersistable, global::SysaVo.WinForms.Internal.IPropertyManagerContainer
	{
		#region PropertyNames
		/// <summary>
		/// Slot indexes shared by PropertyNames and the PropertyManager; each constant must equal
		/// the position of its name in PropertyNames.
		/// </summary>
		static class PropertyIndex
		{
			public const int PreferredLocation = 0;
			public const int SvgSize = 1;
			public const int BoundingBox = 2;
			public const int PenBoundingBox = 3;
			public const int EngineVersion = 4;
			public const int Factories = 5;
			public const int Brushes = 6;
		}

		/// <summary>
		/// Names in PropertyIndex order, so adding a property means appending a name here and a
		/// matching constant.
		/// </summary>
		static readonly string[] PropertyNames = new string[] {
			"PreferredLocation",
			"SvgSize",
			"BoundingBox",
			"PenBoundingBox",
			"EngineVersion",
			"Factories",
			"Brushes",
		};

		/// <summary>
		/// The indexes after the names are those of the complex members.
		/// </summary>
		SysaVo.WinForms.Internal.PropertyManager Properties = new global::SysaVo.WinForms.Internal.PropertyManager(PropertyNames,
			PropertyIndex.PreferredLocation, PropertyIndex.Factories, PropertyIndex.Brushes);
		#endregion
		
		#region Constructors
		/// <summary>
		/// A new state starts with empty shape and brush collections, so Create works before any
		/// load and yields an image with no shapes.
		/// </summary>
		public VectorialImageState()
		{
			Reset();
		}
		
		/// <summary>
		/// Disposes the held collections and replaces them with empty ones, so a second load does
		/// not add to the first image's shapes. Scalar values and the preferred-location list are
		/// left as they are.
		/// </summary>
		void Reset()
		{
			Dispose();
			m_factories = new VectorialShapeStateCollection();
			m_brushes = new VectorialBrushCollection();
		}
		#endregion
		
		#region PreferredLocation
		DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState m_preferredLocation = null;
		/// <summary>
		/// Created on first read, so ProcessMetadata can append to its MetaData list without a null
		/// check; Save can still see null if the getter was never called.
		/// </summary>
		public DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState PreferredLocation
		{
			get
			{
				if (m_preferredLocation == null)
				{
					m_preferredLocation = new global::DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState();
				}
				return m_preferredLocation;
			}
		}
		#endregion
		
		#region IDisposable implementation
		/// <summary>
		/// Disposes both collections but keeps the references; Reset replaces them right after.
		/// </summary>
		public void Dispose()
		{
			if (m_factories != null)
			{
				m_factories.Dispose();
			}
			if (m_brushes != null)
			{
				m_brushes.Dispose();
			}
		}
		#endregion

		#region SvgSize

		SizeF m_svgSize = new SizeF();
		/// <summary>
		/// Width and height from the svg root; the setter goes through Properties, so the value
		/// counts as set for ShouldSerializeSvgSize and Save.
		/// </summary>
		internal SizeF SvgSize
		{
			get { return m_svgSize; }
			set { m_svgSize = Properties.Set<System.Drawing.SizeF>(value, PropertyIndex.SvgSize); }
		}
		#endregion
		
		#region BoundingBox

		RectangleF m_boundingBox = new RectangleF();
		/// <summary>
		/// Union of the geometric bounds of all shapes, computed by ReadXml; Size and Create(false)
		/// read it.
		/// </summary>
		internal RectangleF BoundingBox
		{
			get { return m_boundingBox; }
			set { m_boundingBox = Properties.Set<System.Drawing.RectangleF>(value, PropertyIndex.BoundingBox); }
		}
		#endregion
		
		#region PenBoundingBox

		RectangleF m_penBoundingBox = new RectangleF();
		/// <summary>
		/// Like BoundingBox, but shapes flagged OwnPen add the bounds of their stroke; Create(true)
		/// uses it.
		/// </summary>
		internal RectangleF PenBoundingBox
		{
			get { return m_penBoundingBox; }
			set { m_penBoundingBox = Properties.Set<System.Drawing.RectangleF>(value, PropertyIndex.PenBoundingBox); }
		}
		#endregion
		
		#region TypeName

		string m_typeName = null;
		/// <summary>
		/// The value is stored first and then compared with this runtime type's full name, so a
		/// mismatch throws IOException but still leaves the mismatched name in m_typeName.
		/// </summary>
		internal string TypeName
		{
			get { return m_typeName; }
			set
			{
				m_typeName = value;
				if (this.GetType().FullName != value)
				{
					throw new global::System.IO.IOException(
						string.Format("The deserialization is done against a non-obfuscated version of the library when the serialization was done on a obfsucated version of the library (or vice-versa). CurrentType: {0} - SerializedType: {1}",
							this.GetType().FullName,
							value));
				}
			}
		}
		#endregion
		
		#region EngineVersion
		/// <summary>
		/// Version tag of the persisted layout; the property setter accepts only InitialVersion.
		/// </summary>
		private enum EngineSerializationFileVersion
		{
			NotSpecified = 0,
			InitialVersion = 1,
		}
		private EngineSerializationFileVersion m_engineVersion = EngineSerializationFileVersion.NotSpecified;
		private const EngineSerializationFileVersion s_currentVersion = EngineSerializationFileVersion.InitialVersion;
		/// <summary>
		/// The value is stored and marked set before the check, so a rejected value such as
		/// NotSpecified is kept even though IOException is thrown. The persisted Load path writes
		/// m_engineVersion directly and skips this check.
		/// </summary>
		private EngineSerializationFileVersion EngineVersion
		{
			get { return m_engineVersion; }
			set
			{
				m_engineVersion = Properties.Set<EngineSerializationFileVersion>(value, PropertyIndex.EngineVersion);
				if (value != EngineSerializationFileVersion.InitialVersion)
				{
					throw new global::System.IO.IOException("Mismatch version in the serialization of the vectorial image.");
				}
			}
		}
		#endregion
		
		#region Factories, Brushes

		VectorialShapeStateCollection m_factories = null;
		/// <summary>
		/// Lazily recreated when null, as after Load resets m_factories; ReadXml and Create read
		/// the field directly.
		/// </summary>
		internal VectorialShapeStateCollection Factories
		{
			get
			{
				if (m_factories == null)
				{
					m_factories = new VectorialShapeStateCollection();
				}
				return m_factories;
			}
		}

		VectorialBrushCollection m_brushes = null;
		/// <summary>
		/// Same lazy creation as Factories; ReadShapes adds brushes through this getter.
		/// </summary>
		internal VectorialBrushCollection Brushes
		{
			get
			{
				if (m_brushes == null)
				{
					m_brushes = new VectorialBrushCollection();
				}
				return m_brushes;
			}
		}
		#endregion

		#region Delegates
		/// <summary>
		/// Size of the pen-free BoundingBox.
		/// </summary>
		public SizeF Size
		{
			get
			{
				return m_boundingBox.Size;
			}
		}

		/// <summary>
		/// Reads the Location of BoundingBox; for an svg docked at the origin, as the trace in
		/// ReadXml expects, this is (0,0).
		/// </summary>
		public PointF Center
		{
			get
			{
				return m_boundingBox.Location;
			}
		}

		/// <summary>
		/// Each shape state makes a new GraphicsPath through CreatePath, so each call yields an
		/// independent set of shapes. The brush collection is passed as it is, and pen picks
		/// PenBoundingBox over BoundingBox as the image bounds.
		/// </summary>
		public VectorialImage Create(bool pen)
		{
			VectorialShapeCollection shapes = new VectorialShapeCollection();
			foreach (global::DravoTec.WinForms.Gauge.VectorialEngine.IVectorialShapeState state in this.m_factories)
			{
				shapes.Add(new global::DravoTec.WinForms.Gauge.VectorialEngine.VectorialShape(state, state.CreatePath()));
			}
			return new VectorialImage(shapes, this.m_brushes, pen ? this.m_penBoundingBox : this.m_boundingBox);
		}
		#endregion
		
		#region Load Methods
		/// <summary>
		/// EmptyXmlResolver is set before any read, so external resources such as a DTD are
		/// resolved through it rather than the default resolver. The reader is closed in finally
		/// even when ReadXml throws.
		/// </summary>
		public void Load(global::System.IO.StreamReader reader)
		{
			XmlTextReader xmlReader = null;
			try
			{
				xmlReader = new XmlTextReader(reader);
				xmlReader.XmlResolver = new global::DravoTec.WinForms.Gauge.VectorialEngine.Readers.EmptyXmlResolver();
			
				this.ReadXml(xmlReader);
			}
			finally
			{
				if (xmlReader != null)
				{
					xmlReader.Close();
				}
			}
		}

		/// <summary>
		/// Only the first element named svg is read, through an XmlNodeReader over that node, and
		/// the reader is closed in finally.
		/// </summary>
		public void Load(global::System.Xml.XmlDocument docXml)
		{
			XmlNodeReader xmlReader = null;
			try
			{
				XmlNode xmlNode = docXml.GetElementsByTagName("svg")[0];
				xmlReader = new XmlNodeReader(xmlNode);				
				
				this.ReadXml(xmlReader);
			}
			finally
			{
				if (xmlReader != null)
				{
					xmlReader.Close();
				}
			}
		}

		/// <summary>
		/// Steps run in a fixed order: reset, root attributes, then at most one metadata element
		/// that must be the root's first child, then shapes and brushes until the root closes, then
		/// bounds. Any failure, including an image with no shapes, disposes the collections and is
		/// rethrown wrapped in ApplicationException.
		/// </summary>
		private void ReadXml(XmlReader xmlReader)
		{
			Reset();

			try
			{
				// Holds the enclosing GroupInfo for each open g element; ReadShapes pushes on the
				// opening tag and pops on the closing one.
				Stack stackGroup = new Stack();
				GroupInfo currentGroup = new GroupInfo();
                
				// Passes the XML declaration, comments and whitespace until the first element.
				while (xmlReader.MoveToContent() != XmlNodeType.Element)
				{
					xmlReader.Read();
				}

				// A root with any other name adds no shapes, so the Count check below throws.
				if (xmlReader.Name == @"svg")
				{
                    ProcessAttributes(xmlReader);

                    // Steps from the root start tag onto its first child, which ProcessMetadata
                    // checks for the name metadata.
                    xmlReader.Read();
                    
                    xmlReader.MoveToContent();

                    ProcessMetadata(xmlReader);

                    ReadShapes(xmlReader, currentGroup, stackGroup);
				}

				// An svg with no shape elements, or with only excluded ones, is rejected here.
				if (m_factories.Count == 0)
				{
					throw new InvalidOperationException("The image does not contain any svg layer.");
				}

				// Bounds are computed only after every shape is read, and setting them through the
				// properties marks both as set for Save.
				BoundingBox = ComputeBoudingBox(false, m_factories);
				// Pen-inclusive bounds: a shape with its own pen adds the width of its stroke.
				PenBoundingBox = ComputeBoudingBox(true, m_factories);

				// Diagnostic only: traces when the geometry does not start at (0,0), and loading
				// goes on.
				global::System.Diagnostics.Trace.WriteLineIf(
					Math.Abs(m_boundingBox.Location.X) != 0 || Math.Abs(m_boundingBox.Location.Y) != 0,
					String.Format("The svg does not seem to be docked at the top-left. Location: {0}", m_boundingBox.Location)
					);

				// Traces when the declared size differs from the measured one, for example width
				// 100 declared against geometry 98 wide; again this is only a trace.
				global::System.Diagnostics.Trace.WriteLineIf(
					Math.Abs(m_boundingBox.Size.Width - m_svgSize.Width) != 0 ||
					Math.Abs(m_boundingBox.Size.Height - m_svgSize.Height) != 0,
					String.Format("The size of the svg seems to be inconsistant. Size: {0} - ActualSize: {1}", m_svgSize, m_boundingBox.Size)
					);
			}
			catch (Exception ex)
			{
				// The collections are disposed but not replaced, so the state holds disposed
				// collections until the next Reset.
				m_factories.Dispose();
				m_brushes.Dispose();
				throw new ApplicationException("Error when loading the image.", ex);
			}
		}

		private void ProcessAttributes(XmlReader xmlReader)
		{
			// SvgSize is set only when the root has attributes; missing width or height stays 0.
			// Values are parsed with the invariant culture, so "12.5" reads the same under any
			// culture.
			if (xmlReader.MoveToFirstAttribute())
			{
				SizeF size = SizeF.Empty;
				do
				{
					switch (xmlReader.Name)
					{
						case "width" :
							// A value with units such as 100px makes float.Parse throw
							// FormatException, which ReadXml wraps.
							size.Width = float.Parse(xmlReader.Value, CultureInfo.InvariantCulture);
							break;
						case "height" :
							size.Height = float.Parse(xmlReader.Value, CultureInfo.InvariantCulture);
							break;
					}
				}
				while (xmlReader.MoveToNextAttribute());
                // Set even when neither width nor height was found, so SvgSize is then marked set
                // at 0,0.
                SvgSize = size;
			}
		}

        /// <summary>
        /// Acts only when the current node is named metadata; otherwise it returns without moving,
        /// and ReadShapes starts on that same node. Each anchor element adds one entry to
        /// PreferredLocation.MetaData.
        /// </summary>
        private void ProcessMetadata(XmlReader xmlReader)
        {
            if (xmlReader.Name != "metadata")
            {
                return;
            }

            // An empty metadata element has no end tag, so the loop is skipped.
            bool metadataProcessed = xmlReader.IsEmptyElement;
            
            List<PreferredLocationMetaDatum> preferredLocations = this.PreferredLocation.MetaData;
            // Reads node by node until a node named metadata, which is the closing tag because the
            // opening one is already consumed; nodes with other names are passed over.
            while (!metadataProcessed)
            {
                xmlReader.Read();
                switch (xmlReader.Name)
                {
                    case "metadata" :
                        metadataProcessed = true;
                        break;
                    case "anchor" :
                        // End tags and other non-element nodes named anchor are ignored.
                        if (xmlReader.NodeType != XmlNodeType.Element)
                        {
                            break;
                        }
                        
                        //retrieve the target of the preferred location definition.
                        string preferredLocationTarget = xmlReader.GetAttribute("target");
                        // Case-insensitive enum parse of the target name; a missing or unknown
                        // name throws and aborts the whole load.
                        GaugeType gaugeType = ResolveGaugeType(preferredLocationTarget);
                        
                        // Queries the element the location applies to
                        global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement preferredLocationElement = ResolvePreferredLocationElement(xmlReader.GetAttribute("elementID"));

                        //Reads the value section which contains the point coordinates.
                        string preferredLocationValue = xmlReader.GetAttribute("value");
                        // Expects x,y in invariant format, so "12.5,40" gives PointF(12.5, 40).
                        // Fewer than two parts or a missing value attribute throws, and parts
                        // after the second are ignored.
                        string[] pointCoordinates = preferredLocationValue.Split(new char[] { ',' });

                        global::System.Drawing.PointF locationPoint = new PointF(
                            float.Parse(pointCoordinates[0], CultureInfo.InvariantCulture), float.Parse(pointCoordinates[1], CultureInfo.InvariantCulture)
                            );

                        //Appends the new lcoation.
                        preferredLocations.Add(new PreferredLocationMetaDatum()
                        {
                            ElementId = preferredLocationElement,
                            Location = locationPoint,
                            Target = gaugeType
                        });
                        break;
                }
            }
            // Moves past the metadata end tag, or the empty element, and on to the next content
            // node for ReadShapes.
            xmlReader.Read();
            xmlReader.MoveToContent();
        }

        /// <summary>
        /// Case-insensitive parse of the elementID attribute; a null or unknown name throws.
        /// </summary>
        private global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement ResolvePreferredLocationElement(string preferredLocationElement)
        {
            return (global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement)Enum.Parse(
                typeof(global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement),
                preferredLocationElement, true);
        }

        /// <summary>
        /// Same case-insensitive parse as for element names; a null or unknown name throws.
        /// </summary>
        internal static GaugeType ResolveGaugeType(string gaugeType)
        {
            return (GaugeType)Enum.Parse(typeof(GaugeType), gaugeType, true);
        }

		/// <summary>
		/// Adds each shape's bounds to one path as a rectangle and takes that path's bounds, which
		/// gives their union: boxes (0,0,10,10) and (5,5,20,5) give (0,0,25,10). With includePen,
		/// only shapes flagged OwnPen are measured with a pen, and the others keep their plain
		/// geometry.
		/// </summary>
		private static RectangleF ComputeBoudingBox(bool includePen, VectorialShapeStateCollection factories)
		{
			global::System.Drawing.Drawing2D.GraphicsPath boundingPath = new global::System.Drawing.Drawing2D.GraphicsPath();
			foreach (global::DravoTec.WinForms.Gauge.VectorialEngine.IVectorialShapeState factory in factories)
			{
				global::System.Drawing.Drawing2D.GraphicsPath shapePath = factory.CreatePath();
				RectangleF bounds;
				if (includePen &&
					(factory.Flags & VectorialShapeFlags.OwnPen) != 0)
				{
					// A temporary pen built from the shape's colour and thickness, used only for
					// measuring and disposed below.
					global::System.Drawing.Pen pen = new Pen(factory.Pen.Color, factory.Pen.Thickness);
					global::System.Drawing.Drawing2D.Matrix originalMatrix = new global::System.Drawing.Drawing2D.Matrix();
					originalMatrix.Reset();
					// Bounds widened by the pen width under an identity matrix, joined with the
					// bounds of the geometry alone.
					bounds = shapePath.GetBounds(originalMatrix, pen);
					bounds = RectangleF.Union(bounds, shapePath.GetBounds());
					originalMatrix.Dispose();
					pen.Dispose();
				}
				else
				{
					bounds = shapePath.GetBounds();
				}
				// CloseFigure keeps each rectangle a separate figure in the combined path.
				boundingPath.AddRectangle(bounds);
				boundingPath.CloseFigure();
				// Each path from CreatePath is disposed once it has been measured.
				shapePath.Dispose();
			}
			RectangleF region = boundingPath.GetBounds();
			boundingPath.Dispose();
			return region;
		}

		/// <summary>
		/// Switches on the current node's name and moves the reader on in each case, stopping when
		/// the depth falls below the starting depth at the root's closing tag. Shape readers fill a
		/// factory, which is added to m_factories unless marked Exclude, and gradients become
		/// brushes.
		/// </summary>
		private void ReadShapes(XmlReader xmlReader, GroupInfo currentGroup, Stack stackGroup)
		{
			// Depth of the root's first child; children of nested g elements are deeper and keep
			// the loop going.
			int depth = xmlReader.Depth;
			do
			{
				VectorialShapeReader shapeReader = null;
				VectorialBrush brush = null;

				switch (xmlReader.Name)
				{
					// A switch element is entered rather than skipped, so its children are read as
					// if they sat at the enclosing level.
					case "switch":
						xmlReader.Read();
						break;
                    case "path":
                        shapeReader = new VectorialPathReader();
                        break;
                    case "circle":
						shapeReader = new VectorialCircleReader();
						break;
					case "rect" :
						shapeReader = new VectorialRectangleReader();
						break;
					case "polygon" :
						shapeReader = new VectorialPolygonReader();
						break;
					// On the opening tag the current group is saved and a new one is built from it
					// and the element; the closing tag restores the saved group.
					case "g" :
						if (xmlReader.NodeType == XmlNodeType.Element)
						{
							stackGroup.Push(currentGroup);
							currentGroup = new GroupInfo(currentGroup, xmlReader);
						}
						else
						{
							currentGroup = (GroupInfo)stackGroup.Pop();
						}
						xmlReader.Read();
						break;
				    case "linearGradient" :
						brush = new VectorialLinearBrush();
						break;
					case "radialGradient" :
						brush = new VectorialRadialBrush();
						break;
                    // Unknown elements such as title are skipped together with their subtree; on a
                    // node that is not an element, Skip moves on as Read does.
                    default:
                        xmlReader.Skip();
					    break;
                }

				// After ProcessSvg returns, the current node is consumed before MoveToContent
				// looks for the next one.
				if (shapeReader != null)
				{
					shapeReader.ProcessSvg(xmlReader, currentGroup);
					if (!shapeReader.Factory.Exclude)
					{
						m_factories.Add(shapeReader.Factory);
					}
					xmlReader.Read();
				}

				// Unlike the shape case, no Read follows here, so the position after Process is
				// wherever Process leaves it.
				if (brush != null)
				{
					brush.Process(xmlReader, currentGroup);
					Brushes.Add(brush);
				}

				// Passes whitespace and comments, so both the name switch and the depth test see a
				// real node.
				xmlReader.MoveToContent();
			}
			while (xmlReader.Depth >= depth);
		}
		#endregion Load Methods

		/// <summary>
		/// Only the preferred-location state is a nested container here, and it is still null if
		/// PreferredLocation was never read.
		/// </summary>
		SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			SysaVo.WinForms.Internal.PropertyManager.ContainerCollection a = 
				new SysaVo.WinForms.Internal.PropertyManager.ContainerCollection(1);

			a.Add(m_preferredLocation, PropertyIndex.PreferredLocation);
			return a;
		}

		/// <summary>
		/// Saves this manager's state at level, then the nested containers at level+1 starting from
		/// index 0; both flags start false and are updated by reference in the nested call.
		/// </summary>
		protected virtual void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			Properties.SaveState(savedPropertyManagers, level, index);
			isAnyPropertySet = isAnyPropertyDirty = false;
			
			GetPropertyManagerContainers().ResolveNestedProperties(ref Properties, savedPropertyManagers, level+1, 0, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}
		/// <summary>
		/// Explicit interface members forward to the protected virtual methods, so a subclass
		/// overrides those instead.
		/// </summary>
		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}

		/// <summary>
		/// Mirror of ResolveNestedProperties: restores this level first, then the nested ones at
		/// level+1.
		/// </summary>
		protected virtual void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);
			GetPropertyManagerContainers().RestorePropertyManagers(ref Properties, savedPropertyManagers, level+1, 0, reverseOperations);
		}
		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}

		/// <summary>
		/// Dirty flags are handled by the container collection, which receives this manager by
		/// reference.
		/// </summary>
		protected virtual void ResetDirty()
		{
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}
		void IPropertyManagerContainer.ResetDirty()
		{
			ResetDirty();
		}

		protected virtual void MakeSetDirty()
		{
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}
		void IPropertyManagerContainer.MakeSetDirty()
		{
			MakeSetDirty();
		}

        void IPersistable.Save(global::SysaVo.WinForms.Internal.IPersistWriter writer)
		{
			Save(writer);
		}
        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPrivate/Member[@name="Save"]/*' />
		protected virtual void Save(global::SysaVo.WinForms.Internal.IPersistWriter writer)
		{
			#region SaveCode
			bool isCopy = false;
			if (isCopy) return;

			// The manager's own data is written first, and Load reads it first with
			// Properties.Load, so the two orders must match.
			Properties.Save(writer);

			global::SysaVo.WinForms.Internal.PersistableStyle style = writer.Style;

			//Save Preferred Location
			writer.WriteObject("PreferredLocation", m_preferredLocation, typeof(DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState));
						
			// Scalar values are written only when the manager allows it, while PreferredLocation
			// and both collections are always written; Load reads them in this same order.
			if (Properties.ShouldSerialize(writer, PropertyIndex.SvgSize))
			{
				global::SysaVo.WinForms.Internal.SerializationExtenders.Write(writer, "SvgSize", m_svgSize);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.BoundingBox))
			{
				global::SysaVo.WinForms.Internal.SerializationExtenders.Write(writer, "BoundingBox", m_boundingBox);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.PenBoundingBox))
			{
				global::SysaVo.WinForms.Internal.SerializationExtenders.Write(writer, "PenBoundingBox", m_penBoundingBox);
			}
			if (Properties.ShouldSerialize(writer, PropertyIndex.EngineVersion))
			{
				// Written as ulong; Load casts the value read back through int.
				writer.WriteEnum("EngineVersion", (ulong)m_engineVersion, typeof(EngineSerializationFileVersion));
			}
			writer.WriteCollection("Factories", m_factories, typeof(VectorialShapeStateCollection), null);
			writer.WriteCollection("Brushes", m_brushes, typeof(VectorialBrushCollection), null);
            #endregion SaveCode
		}
		
        void IPersistable.Load(global::SysaVo.WinForms.Internal.IPersistReader reader)
		{
			Load(reader);
		}
        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPrivate/Member[@name="Load"]/*' />
		protected virtual void Load(global::SysaVo.WinForms.Internal.IPersistReader reader)
		{
			#region CheckCode
			bool isCopy = false;
			if (isCopy) return;
			#endregion
			
			#region PropertiesLoad
			Properties.Load(reader);
			#endregion

			global::SysaVo.WinForms.Internal.PersistableStyle style = reader.Style;
			// True when the style lacks IncludesProperties; in that case each value not found in
			// the stream is reset to its default below.
			bool hasProperties = (style & PersistableStyle.IncludesProperties) == 0;

			bool saved = false;

			//Load Preferred Location
			if (Properties.ShouldSerialize(reader, PropertyIndex.PreferredLocation))
			{
				DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState _PreferredLocation = (DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState)reader.ReadObject("PreferredLocation", m_preferredLocation, typeof(DravoTec.WinForms.Gauge.VectorialEngine.Serialization.PreferredLocationState), out saved);
				if (saved)
				{
					m_preferredLocation = _PreferredLocation;
				}
			}
			// With the reference dropped, the PreferredLocation getter creates an empty state on
			// next access.
			if (hasProperties && !saved)
			{
				m_preferredLocation = null;
			}

			saved = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.SvgSize))
			{
				SizeF _SvgSize = default(SizeF);
				saved = global::SysaVo.WinForms.Internal.SerializationExtenders.Read(reader, "SvgSize", ref _SvgSize);
				if (saved)
				{
					m_svgSize = Properties.Set<System.Drawing.SizeF>(_SvgSize, PropertyIndex.SvgSize);
				}
			}
			if (hasProperties && !saved)
			{
				// Cleared through the manager, unlike the null assignments used for the object
				// members.
				ResetSvgSize();
			}

			saved = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.BoundingBox))
			{
				RectangleF _BoundingBox = default(RectangleF);
				saved = global::SysaVo.WinForms.Internal.SerializationExtenders.Read(reader, "BoundingBox", ref _BoundingBox);
				if (saved)
				{
					m_boundingBox = Properties.Set<System.Drawing.RectangleF>(_BoundingBox, PropertyIndex.BoundingBox);
				}
			}
			if (hasProperties && !saved)
			{
				ResetBoundingBox();
			}

			saved = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.PenBoundingBox))
			{
				RectangleF _PenBoundingBox = default(RectangleF);
				saved = global::SysaVo.WinForms.Internal.SerializationExtenders.Read(reader, "PenBoundingBox", ref _PenBoundingBox);
				if (saved)
				{
					m_penBoundingBox = Properties.Set<System.Drawing.RectangleF>(_PenBoundingBox, PropertyIndex.PenBoundingBox);
				}
			}
			if (hasProperties && !saved)
			{
				ResetPenBoundingBox();
			}

			saved = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.EngineVersion))
			{
				// Stored through Properties.Set directly, so the version check in the
				// EngineVersion setter does not run on this path.
				EngineSerializationFileVersion _EngineVersion = (EngineSerializationFileVersion)(int)reader.ReadEnum("EngineVersion", typeof(EngineSerializationFileVersion), out saved);
				if (saved)
				{
					m_engineVersion = Properties.Set<EngineSerializationFileVersion>(_EngineVersion, PropertyIndex.EngineVersion);
				}
			}
			if (hasProperties && !saved)
			{
				ResetEngineVersion();
			}


			saved = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Factories))
			{
				VectorialShapeStateCollection _Factories = (VectorialShapeStateCollection)reader.ReadCollection("Factories", m_factories, typeof(VectorialShapeStateCollection), null, out saved);
				if (saved)
				{
					m_factories = _Factories;
				}
			}
			if (hasProperties && !saved)
			{
				// A null collection is recreated empty by the Factories getter on its next access.
				m_factories = null;
			}


			saved = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Brushes))
			{
				VectorialBrushCollection _Brushes = (VectorialBrushCollection)reader.ReadCollection("Brushes", m_brushes, typeof(VectorialBrushCollection), null, out saved);
				if (saved)
				{
					m_brushes = _Brushes;
				}
			}
			if (hasProperties && !saved)
			{
				m_brushes = null;
			}
		}

        /// <summary>
        /// The ShouldSerialize and Reset method pairs follow the naming pattern that the component
        /// model finds by reflection to decide whether to serialize or reset a property.
        /// </summary>
        [global::System.Reflection.Obfuscation(Exclude=true)]
        bool ShouldSerializeSvgSize()
		{
			return Properties.IsSet(PropertyIndex.SvgSize);
		}

        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPublic/Member[@name="M:ChartWarnings.ChartPublic.ResetProperty(System.String)"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSvgSize()
		{
			// The manager returns the default passed in, which is stored back so the field and the
			// manager agree.
			m_svgSize = Properties.Reset<System.Drawing.SizeF>(PropertyIndex.SvgSize, default(System.Drawing.SizeF));
		}

        [global::System.Reflection.Obfuscation(Exclude=true)]
        bool ShouldSerializeBoundingBox()
		{
			return Properties.IsSet(PropertyIndex.BoundingBox);
		}

        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPublic/Member[@name="M:ChartWarnings.ChartPublic.ResetProperty(System.String)"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetBoundingBox()
		{
			m_boundingBox = Properties.Reset<System.Drawing.RectangleF>(PropertyIndex.BoundingBox, default(System.Drawing.RectangleF));
		}

        [global::System.Reflection.Obfuscation(Exclude=true)]
        bool ShouldSerializePenBoundingBox()
		{
			return Properties.IsSet(PropertyIndex.PenBoundingBox);
		}

        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPublic/Member[@name="M:ChartWarnings.ChartPublic.ResetProperty(System.String)"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetPenBoundingBox()
		{
			m_penBoundingBox = Properties.Reset<System.Drawing.RectangleF>(PropertyIndex.PenBoundingBox, default(System.Drawing.RectangleF));
		}

        [global::System.Reflection.Obfuscation(Exclude=true)]
        bool ShouldSerializeEngineVersion()
		{
			return Properties.IsSet(PropertyIndex.EngineVersion);
		}

        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPublic/Member[@name="M:ChartWarnings.ChartPublic.ResetProperty(System.String)"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetEngineVersion()
		{
			// Resets to NotSpecified, which the EngineVersion setter would reject; the field is
			// written directly.
			m_engineVersion = Properties.Reset<EngineSerializationFileVersion>(PropertyIndex.EngineVersion, EngineSerializationFileVersion.NotSpecified);
		}
	}

    /// <summary>
    /// One anchor from the svg metadata: which gauge element, at which point, for which gauge type.
    /// ProcessMetadata builds these, and the MetaData list of PreferredLocationState holds them.
    /// </summary>
    internal class PreferredLocationMetaDatum : global::SysaVo.WinForms.Internal.IPersistable, global::SysaVo.WinForms.Internal.IPropertyManagerContainer
    {
        #region PropertyNames
        static class PropertyIndex
        {
            public const int ElementId = 0;
            public const int Location = 1;
            public const int Target = 2;
        }

        static readonly string[] PropertyNames = new string[] {
			"ElementId",
			"Location",
			"Target",
		};

        /// <summary>
        /// All three indexes are passed after the names, as in VectorialImageState.
        /// </summary>
        SysaVo.WinForms.Internal.PropertyManager Properties = new global::SysaVo.WinForms.Internal.PropertyManager(PropertyNames,
			0, 1, 2);
        #endregion

        /// <summary>
        /// These are plain auto-properties, so an assignment does not go through Properties and is
        /// not marked as set there.
        /// </summary>
        public global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement ElementId { get; set; }

        public PointF Location { get; set; }

        public GaugeType Target { get; set; }

        SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
        {
            return null;
        }

        /// <summary>
        /// With no nested containers, both flags come straight from this manager.
        /// </summary>
        protected virtual void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            Properties.SaveState(savedPropertyManagers, level, index);
            isAnyPropertySet = Properties.IsAnySet;
            isAnyPropertyDirty = Properties.IsAnyDirty;
        }
        void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
        {
            ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
        }

        protected virtual void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            Properties.RestoreFromState(savedPropertyManagers, level, index);
        }
        void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
        {
            RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
        }

        protected virtual void ResetDirty()
        {
            Properties.ResetDirty();
        }
        void IPropertyManagerContainer.ResetDirty()
        {
            ResetDirty();
        }

        protected virtual void MakeSetDirty()
        {
            Properties.MakeSetDirty();
        }
        void IPropertyManagerContainer.MakeSetDirty()
        {
            MakeSetDirty();
        }

        void global::SysaVo.WinForms.Internal.IPersistable.Save(global::SysaVo.WinForms.Internal.IPersistWriter writer)
        {
            Save(writer);
        }
        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPrivate/Member[@name="Save"]/*' />
        protected virtual void Save(global::SysaVo.WinForms.Internal.IPersistWriter writer)
        {
            #region SaveCode
            bool isCopy = false;
            if (isCopy) return;

            // All three values are then written without ShouldSerialize checks, though Load still
            // checks ShouldSerialize before reading each one.
            Properties.Save(writer);

            global::SysaVo.WinForms.Internal.PersistableStyle style = writer.Style;

            writer.WriteEnum("ElementId", (ulong)ElementId, typeof(global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement));
            global::SysaVo.WinForms.Internal.SerializationExtenders.Write(writer, "Location", Location);
            writer.WriteEnum("Target", (ulong)Target, typeof(GaugeType));
            #endregion //SaveCode
        }

        void global::SysaVo.WinForms.Internal.IPersistable.Load(global::SysaVo.WinForms.Internal.IPersistReader reader)
        {
            Load(reader);
        }
        /// <include file='ChartWarnings.xml' path='ChartWarnings/ChartPrivate/Member[@name="Load"]/*' />
        protected virtual void Load(global::SysaVo.WinForms.Internal.IPersistReader reader)
        {
            #region CheckCode
            bool isCopy = false;
            if (isCopy) return;
            #endregion //CheckCode

            #region PropertiesLoad
            Properties.Load(reader);
            #endregion //PropertiesLoad

            global::SysaVo.WinForms.Internal.PersistableStyle style = reader.Style;
            // Same rule as in VectorialImageState.Load: when true, a value that was not read is
            // reset to its default.
            bool hasProperties = (style & PersistableStyle.IncludesProperties) == 0;


            bool saved = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.ElementId))
            {
                global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement _ElementId = (global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement)(int)reader.ReadEnum("ElementId", typeof(global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement), out saved);
                if (saved)
                {
                    ElementId = _ElementId;
                }
            }
            if (hasProperties && !saved)
            {
                // The default of the enum is its zero value.
                ElementId = default(global::DravoTec.WinForms.Gauge.Primitives.GaugeInnerElement);
            }

            saved = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.Location))
            {
                PointF _Location = default(PointF);
                saved = global::SysaVo.WinForms.Internal.SerializationExtenders.Read(reader, "Location", ref _Location);
                if (saved)
                {
                    Location = _Location;
                }
            }
            if (hasProperties && !saved)
            {
                Location = default(PointF);
            }

            saved = false;
            if (Properties.ShouldSerialize(reader, PropertyIndex.Target))
            {
                GaugeType _Target = (GaugeType)(int)reader.ReadEnum("Target", typeof(GaugeType), out saved);
                if (saved)
                {
                    Target = _Target;
                }
            }
            if (hasProperties && !saved)
            {
                // Target resets to GaugeType.NotSet rather than to the enum's zero value.
                Target = GaugeType.NotSet;
            }
        }
        
    }
}
