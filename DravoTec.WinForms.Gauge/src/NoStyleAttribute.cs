/*
 * Marks a property or field with a flag that the constructor sets once and NoStyle exposes.
 */
using System;


namespace DravoTec.WinForms.Gauge

{

	[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]

	internal class NoStyleAttribute : Attribute

	{

		private readonly bool m_noStyle;

		

		public NoStyleAttribute(bool noStyle)

		{

			m_noStyle = noStyle;

		}

		

		public bool NoStyle

		{

			get

			{

				return m_noStyle;

			}

		}

	}

}
