using System;
using System.ComponentModel;

namespace DravoTec.WinForms.Gauge.Designer {
	/// <summary>
	/// Represents the category attribute.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property)]
	internal class EldevexCategoryAttribute : CategoryAttribute {
		/// <summary>
		/// Initializes a new instance of <see cref="EldevexCategoryAttribute"/> class with the specified category
		/// </summary>
		/// <param name="category">Category</param>
		public EldevexCategoryAttribute(EldevexCategoryType category) : base(category.ToString()) {}
	}
}
