/*
 * Attaches a document flag to a method, property, field or interface; the value given to the
 * constructor is stored once and returned unchanged by Document.
 */
using System;


namespace DravoTec.WinForms.Gauge

{

	[AttributeUsage(AttributeTargets.Method | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Interface)]

	[System.Reflection.Obfuscation(Exclude=true)]

	internal class EldevexDocumentationAttribute : Attribute

	{

		private readonly bool m_document;

		

		public EldevexDocumentationAttribute(bool document)

		{

			this.m_document = document;

		}


		

		public bool Document

		{

			get

			{

				return this.m_document;

			}

		}

	}

}
