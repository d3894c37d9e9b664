/*
 * Parses the comma-separated category list given to a struct or enum into an array of trimmed
 * names. Null or blank input and any blank entry are rejected.
 */
using System;
using System.Collections;


namespace DravoTec.WinForms.Gauge

{

	[AttributeUsage(AttributeTargets.Struct | AttributeTargets.Enum)]

	internal class StyleCategoryAttribute : Attribute

	{

		private string[] m_categories;

		

		public StyleCategoryAttribute(string categories)

		{

			if (categories == null)

			{

				throw new ArgumentNullException("categories");

			}

			if (categories.Trim() == string.Empty)

			{

				throw new ArgumentException("Empty string.", "categories");

			}


			ArrayList categoryList = new ArrayList();

			string[] arrCategories = categories.Split(',');

			foreach (string category in arrCategories)

			{

				// Example: "Gauge, Dial" yields "Gauge" and "Dial", while "Gauge, ,Dial" or a
				// trailing comma throws. Duplicate names are kept.
				if (category.Trim() == string.Empty)

				{

					throw new ArgumentException("One of the included categories is empty.");

				}

				categoryList.Add(category.Trim());

			}

			m_categories = (string[]) categoryList.ToArray(typeof (string));

		}

		

		public string[] Categories

		{

			get

			{

				return this.m_categories;

			}

		}

	}

}
