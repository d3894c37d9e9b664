/*
 * Attaches a description string to a struct or enum, stored as given and returned by Description.
 */
using System;


namespace DravoTec.WinForms.Gauge

{

	[AttributeUsage(AttributeTargets.Struct | AttributeTargets.Enum)]

	internal class StyleDescriptionAttribute : Attribute

	{

		private readonly string m_description;

		

		public StyleDescriptionAttribute(string description)

		{

			this.m_description = description;

		}

		

		public string Description

		{

			get

			{

				return this.m_description;

			}

		}

	}

}
