/*
 * Attribute that gives a property's style editor its layout: grid columns, displayed rows and a
 * height-to-width ratio. It can also carry a list of rendering option names and the name of the
 * service that supplies them. The constructor rejects non-positive columns or ratio and splits the
 * options text on commas.
 */
using System;
using System.Collections;
using DravoTec.WinForms.Gauge.Designer.Services;

namespace DravoTec.WinForms.Gauge.Designer {
	[AttributeUsage(AttributeTargets.Property), System.Reflection.Obfuscation(Exclude=true)]
	internal class StyleEditorAttribute : Attribute, IStyleEditorAttribute {
		private readonly int m_columns;
		private readonly float m_ratio;
		private readonly string m_renderingOptionServiceName;
		private readonly string[] m_renderingOptions;
		private readonly int m_displayedRows;

		/// <summary>
		/// Without options, RenderingOptions is an empty array and RenderingOptionServiceName is
		/// null.
		/// </summary>
		public StyleEditorAttribute(int columns, int rows, float ratio) : this(columns, rows, ratio, null, null) {}

		public StyleEditorAttribute(int columns, int rows, float ratio, string renderingOptions, string renderingOptionServiceName) {
			if(columns <= 0) {
				throw new ArgumentException("The number of columns should be greater than zero.");
			}
			if(ratio <= 0) {
				throw new ArgumentException("The ratio should be greater than zero.");
			}
			this.m_columns = columns;
			this.m_displayedRows = rows;
			this.m_ratio = ratio;
			this.m_renderingOptionServiceName = renderingOptionServiceName;
			// Each piece is trimmed, so "Flat, Shaded" gives "Flat" and "Shaded". An empty string
			// gives one empty entry.
			if(renderingOptions != null) {
				ArrayList options = new ArrayList();
				foreach(string s in renderingOptions.Split(new[] { ',' })) {
					options.Add(s.Trim());
				}
				this.m_renderingOptions = (string[])options.ToArray(typeof(string));
			}
			else {
				this.m_renderingOptions = new string[0];
			}
		}

		public int Columns { get { return this.m_columns; } }
		public int DisplayedRows { get { return this.m_displayedRows; } }
		public float SvgRatioBetweenHeightAndWidth { get { return this.m_ratio; } }
		public string[] RenderingOptions { get { return this.m_renderingOptions; } }
		public string RenderingOptionServiceName { get { return this.m_renderingOptionServiceName; } }
	}
}
