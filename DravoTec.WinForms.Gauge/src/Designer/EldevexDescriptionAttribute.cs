using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Designer {
	/// <summary>
	/// Represents the description attribute.
	/// </summary>
	[ComVisible(false), AttributeUsage(AttributeTargets.Property)]
	public sealed class EldevexDescriptionAttribute : DescriptionAttribute {
		/// <summary>
		/// Initializes a new instance of this class.
		/// </summary>
		public EldevexDescriptionAttribute() {}
		/// <summary>
		/// Initializes a new instance of <see cref="EldevexDescriptionAttribute"/> class with the specified description key
		/// </summary>
		/// <param name="descriptionKey">Key for the description value</param>
		public EldevexDescriptionAttribute(string descriptionKey) : base() {
			base.DescriptionValue = this.GetDescriptionValue(descriptionKey);
		}

		private void ReadAssemblyXml() {
			// Descriptions come from the documentation XML file named after this assembly; if it
			// is missing, the dictionary stays empty.
			string path = Singleton<ProductInfo>.Instance.GetAssemblyPath(Assembly.GetAssembly(this.GetType()).GetName().Name + ".xml", false);
			if(!File.Exists(path)) {
				return;
			}
			
			StringDictionary stringDictionary = EldevexDescriptionAttribute.Dictionary;
			
			var doc = new XmlDocument();
			// Clearing the resolver stops the document from fetching external entities or DTDs.
			doc.XmlResolver = null;
			doc.Load(path);
			foreach(XmlNode child in doc.DocumentElement.ChildNodes) {
				if(child.Name == "members") {
					foreach(XmlNode member in child.ChildNodes) {
						XmlAttribute nameAttribute = member.Attributes["name"];
						if(nameAttribute != null) {
							string name = nameAttribute.Value;
							if(name != null && name.StartsWith("P:")) {
								// key has a structure "P:DravoTec.WinForms.Gauge.ChartCore.ValueAxes"
								// We just want the pieces after the Second Dot.
								int pos = name.LastIndexOf('.');
								// Moves back to the second-to-last dot, so
								// "P:DravoTec.WinForms.Gauge.ChartCore.ValueAxes" becomes
								// "ChartCore.ValueAxes".
								pos = name.LastIndexOf('.', pos-1);
								name = name.Substring(pos + 1);	
								
								if(name.StartsWith("ChartCore.")) {
									//so that when visible groups collection should display descriptions
									name = name.Replace("ChartCore.", "Chart.");
								}

								try {
									// The first child node (normally the summary) is the text;
									// duplicate keys throw, and the first entry wins.
									stringDictionary.Add(name, member.ChildNodes[0].InnerText);
								}
								catch(ArgumentException){}

							}
						}
					}
					// Only the first "members" element is read.
					break;
				}
			}
		}

		private string GetDescriptionValue(string s) {
			// The dictionary is built once per process, on first use; malformed XML leaves it
			// partly filled or empty.
			if(EldevexDescriptionAttribute.Dictionary == null) {
				EldevexDescriptionAttribute.Dictionary = new StringDictionary();
				try {
					this.ReadAssemblyXml();
				}
				catch (XmlException) {}
			}
			string text = EldevexDescriptionAttribute.Dictionary[s];
			if(text == null) {
				// An unknown key is returned as its own description.
				return s;
			}
			return text;
		}

		/// <summary>
		/// Gets or sets the description dictionary.
		/// </summary>
		public static StringDictionary Dictionary { get; set; }
	}
}
