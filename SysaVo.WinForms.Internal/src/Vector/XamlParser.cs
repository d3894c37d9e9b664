/*
 * Builds an object tree from XAML-style markup by reading an XmlReader recursively, one element
 * per Parse call. ConvertValue turns each element name into a new object, and Parse applies its
 * attributes. Parse then walks the element's content: "Type.Property" elements set properties,
 * other elements become children through a nested Parse, and text goes to AddChild. Attribute
 * values in braces either register bindings or are resolved from the container's resources at read
 * time, so a referenced resource must already be in the container. Any unsupported type, property,
 * child or markup value raises a FormatException.
 */
using System;
using System.Xml;
namespace SysaVo.WinForms.Internal.Vector
{
	public class XamlParser
	{
		public XamlParser()
		{
		}

		/// <summary>
		/// When obj is given, the element's attributes and content are applied to it instead of
		/// creating a new object. Returns the built object, or, for Double, String and DashStyle
		/// elements, the plain value held by the wrapper. On return the reader sits on the first
		/// content node after this element.
		/// </summary>
		public static object Parse(XmlReader xmlReader, IXamlObject obj, IDrawableContainer container, IXamlObject parent, ResourceDictionary.ResourceKeyParser parser, string parentPropertyName)
		{
			xmlReader.MoveToContent();
			// Every node deeper than start belongs to this element's content.
			int start = xmlReader.Depth;
			string typename = xmlReader.Name;
			XamlValueWrapper valueWrapper = null;
			if (obj == null)
			{
				// container is passed by ref, so a DataTemplate becomes the container for this
				// element's own attributes and descendants while the caller's container stays
				// unchanged.
				object value = ConvertValue(typename, ref container, parent, parentPropertyName);
				IXamlObject xamlObject = value as IXamlObject;
				if (xamlObject != null)
				{
					obj = xamlObject;
				}
				else
				{
					valueWrapper = value as XamlValueWrapper;
					if (valueWrapper != null)
					{
						obj = valueWrapper.GetXamlObject();
					}
				}
				obj.Parent = parent;
			}
			// A root element acts as its own parent, so the HandleChildValue fallback below never
			// receives null.
			if (parent == null)
			{
				parent = obj;
			}

			if (xmlReader.MoveToFirstAttribute())
			{
				do
				{
					string attribName = xmlReader.Name;
					string attribValue = xmlReader.Value;
					// Binding attributes are registered with the container rather than set now,
					// StaticResource values are looked up and set immediately, and {x:Null} sets
					// null.
					if (attribValue.StartsWith("{"))
					{
						if (attribValue.StartsWith("{Binding Path="))
						{
							AddConverter(obj, attribName, attribValue, container);
						}
						else if (attribValue.StartsWith("{StaticResource "))
						{
							AddDependencyProperty(obj, attribName, attribValue, container, parent);
						}
						else if (attribValue == "{x:Null}")
						{
							obj.SetValue(attribName, null);
						}
						else
						{
							throw new FormatException("Unsupported value " + attribValue);
						}
					}
					else if (!attribName.StartsWith("xmlns:"))
					{
						// Namespace declarations are skipped. The object gets the first chance at
						// a property; only if it declines is the parent asked, which lets a parent
						// accept attributes written on its children.
						if (!obj.ParseValue(attribName, attribValue) && !parent.HandleChildValue(obj, attribName, attribValue))
						{
							throw new FormatException(string.Format("Object of type {0} does not support property {1}", obj.GetType().Name, attribName));
						}
					}
				}
				while (xmlReader.MoveToNextAttribute());
			}

			// Moves off the start tag; MoveToContent skips whitespace and comments so that Depth
			// reflects the next element, text or end tag.
			xmlReader.Read();
			xmlReader.MoveToContent();
			if (xmlReader.Depth > start)
			{
				// Property elements are matched against the element name as written, so
				// <Canvas.Resources> matches only under <Canvas>, not under <C>.
				string propertyPrefix = typename + ".";
				while (xmlReader.Depth > start)
				{
					if (xmlReader.NodeType == XmlNodeType.Element)
					{
						if (xmlReader.Name.StartsWith(propertyPrefix))
						{
							string propertyName = xmlReader.Name.Substring(propertyPrefix.Length);
							object propertyValue = null;
							IXamlObject propertyObject = null;
							IXamlObject propertyParent = obj;
							int propertyDepth = 0;
							// The Resources property element itself is parsed as the
							// ResourceDictionary: its children are added to the dictionary, and
							// the dictionary takes the key parser when one was given.
							if (propertyName == "Resources")
							{
								ResourceDictionary resources = new ResourceDictionary();
								if (parser != null)
								{
									resources.KeyParser = parser;
								}
								propertyValue = resources;
								propertyObject = resources;
								propertyParent = resources;
							}
							else
							{
								// For other properties the reader steps into the first value
								// element, and propertyDepth records the depth of the values.
								xmlReader.Read();
								xmlReader.MoveToContent();
								propertyDepth = xmlReader.Depth;
							}
							// Each value element at propertyDepth is parsed and passed to SetValue
							// in turn, so a property with three child elements receives three
							// SetValue calls. The loop ends once the reader climbs above
							// propertyDepth, at the property element's end tag.
							while (true)
							{
								object parsedValue = Parse(xmlReader, propertyObject, container, propertyParent, parser, propertyName);
								if (propertyValue == null)
								{
									propertyValue = parsedValue;
								}
								if (!obj.SetValue(propertyName, propertyValue))
								{
									throw new FormatException(string.Format("Object of type {0} does not support property {1}", obj.GetType().Name, propertyName));
								}
								if (propertyName == "Resources" || xmlReader.Depth < propertyDepth)
								{
									break;
								}
								propertyValue = null;
							}
							// Consumes the property element's end tag; for Resources the nested
							// Parse call has already consumed it.
							if (propertyName != "Resources")
							{
								xmlReader.Read();
								xmlReader.MoveToContent();
							}
						}
						else
						{
							// Any other element is a child object, with this element as its
							// parent.
							object child = Parse(xmlReader, null, container, obj, parser, null);
							if (!obj.AddChild(child))
							{
								throw new FormatException(string.Format("Object of type {0} does not support child", obj.GetType().Name));
							}
						}
					}
					else if (xmlReader.NodeType == XmlNodeType.Text)
					{
						// Text content, such as the 1.5 in <Double>1.5</Double>, goes to AddChild
						// unchanged.
						if (!obj.AddChild(xmlReader.Value))
						{
							throw new FormatException(string.Format("Object of type {0} does not support child", obj.GetType().Name));
						}
						xmlReader.Read();
						xmlReader.MoveToContent();
					}
					else
					{
						// Other node types are skipped.
						xmlReader.Read();
						xmlReader.MoveToContent();
					}
				}
			}

			// Consumes this element's end tag. An empty element such as <Ellipse/> has none, and
			// the reader already stands on the next node.
			if (xmlReader.Depth == start && xmlReader.NodeType == XmlNodeType.EndElement)
			{
				xmlReader.Read();
				xmlReader.MoveToContent();
			}
			if (valueWrapper == null)
			{
				return obj;
			}
			return valueWrapper.GetValue();
		}

		/// <summary>
		/// Registers a binding for the path named first in the markup and attaches this object's
		/// property to it with an optional converter and parameter. The converter must be written
		/// as {StaticResource key} and must already be in the container's resources.
		/// ConverterParameter is read only when a converter is present.
		/// </summary>
		private static void AddConverter(IXamlObject xamlObject, string attribName, string attribValue, IDrawableContainer container)
		{
			string path = VectorUtils.GetMarkupValue(attribValue, 0);
			Binding binding = container.Bindings.Add(path);
			IValueConverter converter = null;
			object converterParameter = null;
			int converterIndex = attribValue.IndexOf("Converter=");
			if (converterIndex != -1)
			{
				string converterText = VectorUtils.GetMarkupValue(attribValue, converterIndex);
				if (!converterText.StartsWith("{StaticResource "))
				{
					throw new FormatException(string.Format("Error handling converter {0}", attribValue));
				}
				// 16 is the length of "{StaticResource ", and the extra 1 drops the closing brace,
				// so "{StaticResource Mul}" (20 chars) yields Substring(16, 3), which is "Mul".
				string resourceKey = converterText.Substring(16, converterText.Length - 17);
				object resourceFound = container.Resources[resourceKey];
				if (resourceFound == null)
				{
					throw new FormatException("Failed to find resource " + resourceKey);
				}
				converter = resourceFound as IValueConverter;
				if (converter == null)
				{
					throw new FormatException(string.Format("Class {0} is not a converter", resourceFound.GetType().Name));
				}
				int parameterIndex = attribValue.IndexOf("ConverterParameter=");
				if (parameterIndex != -1)
				{
					converterParameter = VectorUtils.GetMarkupValue(attribValue, parameterIndex);
				}
			}
			binding.AddEntry(xamlObject, attribName, converter, converterParameter);
		}

		/// <summary>
		/// Takes the key between the first space and the next closing brace, so "{StaticResource
		/// Fill1}" gives "Fill1". The resource object itself becomes the property value, and a null
		/// lookup counts as missing.
		/// </summary>
		private static void AddDependencyProperty(IXamlObject obj, string attribName, string attribValue, IDrawableContainer container, IXamlObject parent)
		{
			int indexStart = attribValue.IndexOf(' ') + 1;
			int indexEnd = attribValue.IndexOf('}', indexStart);
			string resourceKey = attribValue.Substring(indexStart, indexEnd - indexStart);
			object resourceFound = container.Resources[resourceKey];
			if (resourceFound == null)
			{
				throw new FormatException("Failed to find resource " + resourceKey);
			}
			if (!obj.SetValue(attribName, resourceFound))
			{
				throw new FormatException(string.Format("Object of type {0} does not support property {1}", obj.GetType().Name, attribName));
			}
		}

		/// <summary>
		/// Maps an element name, with any namespace prefix removed (x:Double becomes Double), to a
		/// new object; each short name is an alias for a long one. Double, String and DashStyle
		/// come wrapped so that their text can be collected before Parse returns the plain value.
		/// </summary>
		private static object ConvertValue(string targetType, ref IDrawableContainer container, IXamlObject parent, string parentPropertyName)
		{
			int colonIndex = targetType.IndexOf(':');
			if (colonIndex != -1)
			{
				targetType = targetType.Substring(colonIndex + 1);
			}
			switch (targetType)
			{
			case "C":
			case "Canvas":
				return new Canvas();
			case "DockPanel":
				return new DockPanel();
			case "g":
			case "Grid":
				return new GridPanel();
			case "RD":
			case "RowDefinition":
				return new RowDefinition();
			case "CD":
			case "ColumnDefinition":
				return new ColumnDefinition();
			case "V":
			case "Viewbox":
				return new Viewbox();
			case "B":
			case "Border":
				return new RoundedRectangle();
			case "Pl":
			case "Polyline":
				return new PolyShape(true);
			case "E":
			case "Ellipse":
				return new EllipseShape();
			case "P":
			case "Path":
				return new PathShape();
			case "Po":
			case "Polygon":
				return new PolyShape(false);
			case "Line":
				return new LineShape();
			case "Rectangle":
				return new RoundedRectangleShape();
			case "L":
			case "LinearGradientBrush":
				return new LinearGradient();
			case "R":
			case "RadialGradientBrush":
				return new RadialGradient();
			case "G":
			case "GradientStop":
				return new GradientStop();
			case "DrawingBrush":
				return new DrawingBrush();
			case "ImageBrush":
				return new ImageBrush();
			case "TG":
			case "TransformGroup":
				return new TransformGroup();
			case "TS":
			case "ScaleTransform":
				return new ScaleTransform2();
			case "TR":
			case "RotateTransform":
				return new RotateTransform();
			case "TT":
			case "TranslateTransform":
				return new TranslateTransform2();
			case "T":
			case "DataTemplate":
			{
				// Replacing the container through the ref parameter sends bindings and resource
				// lookups inside the template to the template.
				DataTemplate dataTemplate = new DataTemplate();
				container = dataTemplate;
				return dataTemplate;
			}
			case "BBE":
			case "BlurBitmapEffect":
				return new BlurBitmapEffect();
			case "MultiplyConverter":
				return new MultiplyConverter();
			case "GeometryDrawing":
				return new GeometryShape();
			case "GeometryGroup":
				return new GeometryGroup();
			case "RectangleGeometry":
				return new RectangleGeometry();
			case "Th":
			case "Thickness":
				return new Thickness();
			case "D":
			case "Double":
				return new XamlValueWrapper(new DoubleValue());
			case "String":
				return new XamlValueWrapper(new StringValue());
			case "S":
			case "Switch":
				return new SwitchShape();
			case "DS":
			case "DashStyle":
				return new XamlValueWrapper(new EnumValue(typeof(System.Drawing.Drawing2D.DashStyle)));
			default:
				throw new FormatException(string.Format("Unsupported type {0}", targetType));
			}
		}
	}
}
