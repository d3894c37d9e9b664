/*
 * Stores a category index on a property or field. The constructor throws for a negative index, so
 * CategoryIndex is never below zero.
 */
using System;


namespace DravoTec.WinForms.Gauge

{

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]

	internal class StyleMappingCategoryAttribute : Attribute

	{

		private readonly int m_categoryIndex;

		

		public StyleMappingCategoryAttribute(int categoryIndex)

		{

			if (categoryIndex < 0)

			{

				throw new ArgumentException("The index should not be negative.");

			}

			this.m_categoryIndex = categoryIndex;

		}

		

		public int CategoryIndex

		{

			get

			{

				return this.m_categoryIndex;

			}

		}

	}

}
