/*
 * Marks a property with a bindable flag that is fixed at construction and read back unchanged
 * through Bindable.
 */
using System;


namespace DravoTec.WinForms.Gauge

{

	[System.Reflection.Obfuscation(Exclude=true)]

	[AttributeUsage(AttributeTargets.Property)]

	internal class EldevexBindableAttribute : Attribute

	{

		private readonly bool m_bindable;

		

		public EldevexBindableAttribute(bool bindable)

		{

			this.m_bindable = bindable;

		}

		

		public bool Bindable

		{

			get

			{

				return this.m_bindable;

			}

		}

	}

}
