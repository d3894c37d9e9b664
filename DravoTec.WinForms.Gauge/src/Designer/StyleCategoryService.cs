/*
 * Answers style-category questions for one style type by reading attributes on the type and on the
 * properties that StyleUtils lists for it. Style instances are the values of those properties,
 * read with a null target. A style's category is found by matching its Name to a property name and
 * using that property's mapping index into the type's category list.
 */
using System;
using System.Collections;
using System.Reflection;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Designer
{
	internal class StyleCategoryService : IStyleCategoryService
	{
		private readonly Type m_styleType;

		public StyleCategoryService(Type styleType)
		{
			m_styleType = styleType;
		}

		#region IStyleCategoryService Members

		public string Description
		{
			get
			{
				// Inherited attributes are searched here, unlike in Categories, which only looks
				// at the type itself; the first match wins.
				object[] attributes = m_styleType.GetCustomAttributes(typeof (StyleDescriptionAttribute), true);
				if (attributes.Length != 0)
				{
					var styleDescription = (StyleDescriptionAttribute) attributes[0];
					return styleDescription.Description;
				}
				return string.Empty;
			}
		}

		public bool IsStyleDefined(string style)
		{
			// String == is an ordinal comparison, so the case of the name must match exactly.
			foreach (IStyle styleItem in StyleUtils.GetBuiltInStyles(m_styleType))
			{
				if(styleItem.Name == style)
				{
					return true;
				}
			}
			return false;
		}

    public bool IsNoneStyle(string style)
    {
      bool res = false;
      foreach (PropertyInfo memberInfo in StyleUtils.GetProperties(m_styleType))
      {
        if(memberInfo.Name == style)
        {
          // A property with a matching name but no NoStyleAttribute leaves the result false.
          object[] attributes = memberInfo.GetCustomAttributes(typeof (NoStyleAttribute), false);
          if (attributes.Length != 0)
          {
            var attributeStyle = (NoStyleAttribute) attributes[0];
            res = attributeStyle.NoStyle;
            break;
          }
        }

      }
      return res;
    }

		public string[] Categories
		{
			get
			{
				object[] customAttributes = m_styleType.GetCustomAttributes(typeof (StyleCategoryAttribute), false);

				if (customAttributes.Length == 0)
					return new string[0];

				var attribute = (StyleCategoryAttribute) customAttributes[0];
				return attribute.Categories;
			}
		}

		public object[] GetStylesInCategory(string category)
		{
			var styles = new ArrayList();
			foreach (PropertyInfo memberInfo in StyleUtils.GetProperties(m_styleType))
			{
				// A null target reads static properties; each one must hold an IStyle or the cast
				// throws.
				var style = (IStyle) memberInfo.GetValue(null, new object[0]);
				// A null category returns every style; a style with no resolvable category never
				// matches a non-null category, because GetStyleCategory returns null for it.
				if(category == null || GetStyleCategory(style) == category)
				{
					styles.Add(style);
				}
			}
			return styles.ToArray();
		}

    public string GetStyleCategory(object style)
		{
			if (!(style is IStyle))
			{
				throw new ArgumentException("The parameter is not a style.", "style");
			}

			string[] styleCategories = Categories;
			string styleCategory = null;
			if(styleCategories.Length != 0)
			{
				StyleMappingCategoryAttribute mapping = null;
				foreach (PropertyInfo memberInfo in StyleUtils.GetProperties(m_styleType))
				{
					object[] attributes = memberInfo.GetCustomAttributes(typeof (StyleMappingCategoryAttribute), false);
					
          if (attributes.Length != 0)
					{
						// mapping is not reset for each property, so a matching property without
						// the attribute uses the last mapping seen on an earlier property.
						mapping = (StyleMappingCategoryAttribute) attributes[0];
					} 

					if(((IStyle)style).Name == memberInfo.Name)
					{
						if (mapping == null || mapping.CategoryIndex > styleCategories.Length)
						{
							break;
						}
						styleCategory = styleCategories[mapping.CategoryIndex];
						break;
					}
				}
			}
			return styleCategory;
		}

		#endregion
	}
}
