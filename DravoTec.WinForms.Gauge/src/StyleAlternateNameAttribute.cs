/*
 * Gives a property or field an alternate name string, stored exactly as passed, null included, and
 * returned unchanged by AlternateName.
 */
using System;


namespace DravoTec.WinForms.Gauge

{

	[System.Reflection.Obfuscation(Exclude=true)]

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]

	internal class StyleAlternateNameAttribute : Attribute

	{

		private readonly string m_alternateName;

		

		public StyleAlternateNameAttribute(string alternateName)

		{

			this.m_alternateName = alternateName;

		}

		

		public string AlternateName

		{

			get

			{

				return this.m_alternateName;

			}

		}

	}

}
