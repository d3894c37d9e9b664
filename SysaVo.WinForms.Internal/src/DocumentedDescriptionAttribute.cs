using System;
using System.Reflection;
using System.IO;
using System.Xml;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Microsoft.Win32;


namespace SysaVo.WinForms.Internal {
	/// <summary>
	/// Wrapper over native DescriptionAttribute.
	/// Extracts description text from help XML file for the current language.
	/// </summary>
	[AttributeUsage(AttributeTargets.All)]
	[ComVisible(false)]
	sealed class DocumentedDescriptionAttribute : DescriptionAttribute {
		/// <summary>
		/// Initializes a new instance of the DocumentedDescriptionAttribute class.
		/// </summary>
		public DocumentedDescriptionAttribute() : base() {}

		/// <summary>
		/// Initializes a new instance of the DocumentedDescriptionAttribute class and initialized it with the specified string.
		/// </summary>
		/// <param name="descriptionID">Description string identifier.</param>
		public DocumentedDescriptionAttribute(string descriptionID) : base(descriptionID) {}

		/// <summary>
		/// Gets the description stored in this attribute.
		/// </summary>
		public override string Description {
			get {
				// Lookup runs once per attribute instance; the flag is set before the call so a
				// failing lookup is not retried.
				if (!DescriptionValue_IsLocalized) {
					DescriptionValue_IsLocalized = true;
					DescriptionValue = LocalizeDescriptionValue(base.Description);
				}
				// Returns base.Description, which DescriptionValue has just replaced with the
				// looked-up text.
				return base.Description;
			}
		}
		bool DescriptionValue_IsLocalized;

		/// <summary>
		/// Returns localized string for the specified string identifier.
		/// </summary>
		/// <param name="name">ID string.</param>
		/// <returns>Localized string for current language.</returns>
		string LocalizeDescriptionValue(string name) {
			// The dictionary is static and built once for all instances; a missing file or
			// malformed XML leaves it empty, so every lookup then returns the identifier itself.
			if (DescriptionDictionary == null) {
				DescriptionDictionary = new StringDictionary();
				try {
					Localize();
				} catch (XmlException) {}
			}
			// StringDictionary keys are case-insensitive, so identifiers differing only in case
			// share one entry.
			string value = DescriptionDictionary[name];
			// An unknown identifier is returned unchanged as the description.
			if (value == null)
				return name;
			return value;
		}

		/// <summary>
		/// Gets string dictionary.
		/// </summary>
		static StringDictionary DescriptionDictionary { get; set; }

		/// <summary>
		/// Localizes help XML file.
		/// </summary>
		void Localize() {
			// The help file is looked for beside this assembly, with the same base name and an
			// .xml extension.
			String AppFolder = Assembly.GetExecutingAssembly().Location;
			string s1 = Path.GetFileNameWithoutExtension(AppFolder) + ".xml";
			string XMLName = Path.Combine(Path.GetDirectoryName(AppFolder), s1);
			// no file with localized help?
			if (!File.Exists(XMLName))
				return;
			// create and populate a string dictionary
			XmlDocument doc = new XmlDocument();
			// No resolver, so external entities and DTDs referenced by the file are not fetched.
			doc.XmlResolver = null;
			doc.Load(XMLName);
			// enumerate elements under root
			foreach (XmlNode node in doc.DocumentElement.ChildNodes) {
				// find members tag
				if (node.Name == "members") {
					// enumerate elements under members
					foreach (XmlNode memberNode in node.ChildNodes) {
						// find name attribute
						XmlAttribute attr = memberNode.Attributes["name"];
						if (attr == null)
							continue;
						string key = attr.Value;
						if (key == null)
							continue;
					    // Drops everything up to the second dot: "P:Ns.Type.Prop" becomes
					    // "Type.Prop". With fewer than two dots the index wraps to -1 and the
					    // whole name is kept, or only the part after the one dot.
					    int lastIndex = key.IndexOf('.');
					    lastIndex = key.IndexOf('.', lastIndex + 1);
					    key = key.Substring(lastIndex + 1);

						// add it to the dictionary
						try {
							// The first child node's text is the description. Duplicate keys throw
							// ArgumentException and are ignored, so the first entry wins.
							DescriptionDictionary.Add(key, memberNode.ChildNodes[0].InnerText);
						} catch (ArgumentException) {}
					}
				}
			}
		}
	}
}
