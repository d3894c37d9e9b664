/*
 * Holds designer options for a single property: boolean flags, text settings such as Category,
 * Format, Prefix and Suffix, and an integer Order, each stored in its own private field with no
 * checks on set. The constructor starts Enabled and Persist at true, and every other option keeps
 * its type default. Because the class carries Conditional("NEVER"), the compiler drops each
 * application of this attribute unless the NEVER symbol is defined where it is applied, so in
 * ordinary builds no instance reaches metadata and reflection will not find it.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;

namespace SysaVo.WinForms.Internal {
	// Summary:
	//     Describes control properties to be shown in VS.NET designer.
	[AttributeUsage(AttributeTargets.Property)]
	[Conditional("NEVER")]
	sealed class PropertyOptionsAttribute : Attribute {
		/// <summary>
		/// Example: a bare [PropertyOptions] reads Enabled = true, Persist = true, Browsable =
		/// false, Category = null, Order = 0.
		/// </summary>
		public PropertyOptionsAttribute () {
			Enabled = true;
			Persist = true;
		}

		// Summary:
		//     Property appears in designer;
		public bool Browsable {
			get { return Browsable_Value; }
			set { Browsable_Value = value; }
		}
		bool Browsable_Value;

		public bool Enabled {
			get { return Enabled_Value; }
			set { Enabled_Value = value; }
		}
		bool Enabled_Value;

		// Summary:
		//     Category asso the property.
		public string Category {
			// Any string is accepted, including empty; unset reads as null.
			get { return Category_Value; }
			set { Category_Value = value; }
		}
		string Category_Value;

		public string Group {
			get { return Group_Value; }
			set { Group_Value = value; }
		}
		string Group_Value;

		// Summary:
		//     Property is read-only.
		public bool ReadOnly {
			get { return ReadOnly_Value; }
			set { ReadOnly_Value = value; }
		}
		bool ReadOnly_Value;

		public bool Serializable {
			get { return Serializable_Value; }
			set { Serializable_Value = value; }
		}
		bool Serializable_Value;

		public bool Localizable {
			get { return Localizable_Value; }
			set { Localizable_Value = value; }
		}
		bool Localizable_Value;

		public string DisplayName {
			get { return DisplayName_Value; }
			set { DisplayName_Value = value; }
		}
		string DisplayName_Value;

		public string Summary {
			get { return Summary_Value; }
			set { Summary_Value = value; }
		}
		string Summary_Value;

		public bool Persist {
			get { return Persist_Value; }
			set { Persist_Value = value; }
		}
		bool Persist_Value;

		public string Format {
			get { return Format_Value; }
			set { Format_Value = value; }
		}
		string Format_Value;

		public string Prefix {
			get { return Prefix_Value; }
			set { Prefix_Value = value; }
		}
		string Prefix_Value;

		public string Suffix {
			get { return Suffix_Value; }
			set { Suffix_Value = value; }
		}
		string Suffix_Value;

		public bool Hidden {
			get { return Hidden_Value; }
			set { Hidden_Value = value; }
		}
		bool Hidden_Value;

		public bool Cached {
			get { return Cached_Value; }
			set { Cached_Value = value; }
		}
		bool Cached_Value;

		public bool Virtualized {
			get { return Virtualized_Value; }
			set { Virtualized_Value = value; }
		}
		bool Virtualized_Value;

		public bool Obsolete {
			get { return Obsolete_Value; }
			set { Obsolete_Value = value; }
		}
		bool Obsolete_Value;

		public bool Required {
			get { return Required_Value; }
			set { Required_Value = value; }
		}
		bool Required_Value;

		/// <summary>
		/// No range is enforced, so negative or repeated Order values are kept as given.
		/// </summary>
		public int Order {
			get { return Order_Value; }
			set { Order_Value = value; }
		}
		int Order_Value;

		public bool Nullable {
			get { return Nullable_Value; }
			set { Nullable_Value = value; }
		}
		bool Nullable_Value;

		/// <summary>
		/// Holds only a bool, so it cannot carry a default of the property's own type.
		/// </summary>
		public bool DefaultValue {
			get { return DefaultValue_Value; }
			set { DefaultValue_Value = value; }
		}
		bool DefaultValue_Value;

		public bool Indexed {
			get { return Indexed_Value; }
			set { Indexed_Value = value; }
		}
		/// <summary>
		/// Like the other flags except Enabled and Persist, Indexed reads false until set.
		/// </summary>
		bool Indexed_Value;
	}
}
