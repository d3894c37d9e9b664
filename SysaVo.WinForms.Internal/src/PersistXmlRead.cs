/*
 * Reads persisted object state from an XML stream by adapting a forward-only XmlReader to the
 * node, value and attribute callbacks of the PersistTextRead base. The expanded flag records that
 * the reader still sits on an element already matched by FindNode or ExpandNode, so the next
 * lookup must first step past it. FindNode, GetElementValue, CollapseNode and the child enumerator
 * all move the same reader, so calls must follow document order and nothing can be read twice.
 */
using System;
using System.Globalization;
using System.IO;
using System.Collections;
using System.Xml;

namespace SysaVo.WinForms.Internal
{
	[CLSCompliant(false)]
	public sealed class PersistXmlRead : PersistTextRead
	{
		private XmlReader xr;
		/// <summary>
		/// True while the reader rests on an element already claimed; the next FindNode or
		/// CollapseNode reads one node before inspecting again.
		/// </summary>
		private bool expanded;

		public PersistXmlRead(Stream stream, CultureInfo culture)
		{
			XmlReaderSettings settings = new XmlReaderSettings();
			settings.IgnoreWhitespace = true;
			settings.IgnoreComments = true;
			settings.CheckCharacters = false;
			settings.CloseInput = true;
			
			this.xr = XmlReader.Create(stream, settings);
			this.Culture = culture;
		}
		
		public override bool Start (object mainObject, string signature)
		{
			if (!base.Start(mainObject, signature))
				return false;

			// A Culture attribute on the root element overrides the culture given to the
			// constructor; the following Read steps into the root's content.
			this.xr.MoveToContent();
			string s = this.xr.GetAttribute("Culture");
			if (!string.IsNullOrEmpty(s))
				this.Culture = new CultureInfo(s);

			this.xr.Read();
			return true;
		}
		
		protected override object FindNode(string name)
		{
			if (this.expanded)
			{
				this.expanded = false;
				if (!this.xr.Read())
					return null;
			}

			if (this.xr.MoveToContent() != XmlNodeType.Element)
				return null;

			// Names match ignoring case; on a mismatch the reader is not moved, so the caller can
			// try another name at the same spot.
			if (!string.Equals(name, this.xr.Name, StringComparison.OrdinalIgnoreCase))
				return null;
			
			this.expanded = true;
			return name;
		}

		protected override string GetElementValue (string name)
		{
			string result = null;
			// With a null name the value comes from the current element without any lookup.
			if (name != null && this.FindNode(name) == null)	return null;
			
			this.xr.MoveToContent();
			if (this.xr.IsEmptyElement)
				return null;
				
			this.xr.Read();
			this.expanded = false;
			
			// An element holding child elements instead of text yields null; for a named lookup
			// its end tag is consumed only when it comes right after the start tag.
			if (this.xr.MoveToContent() != XmlNodeType.Text)
			{
				if (name != null && this.xr.NodeType == XmlNodeType.EndElement)
					this.xr.Read();
				return null;
			}

			result = this.xr.Value;
			if (name != null)
			{
				// Advances to the element's end tag and past it, leaving the reader on the next
				// sibling.
				while (this.xr.Read())
				{
					if (this.xr.MoveToContent() == XmlNodeType.EndElement)
					{
						this.xr.Read();
						break;
					}
				}
			}

			return result;
		}

		protected override object ExpandNode(object node)
		{
			this.expanded = true;
			return node;
		}

		protected override void CollapseNode(object oldValue)
		{
			if (oldValue == null)
				return;

			if (this.expanded)
			{
				this.expanded = false;
				if (!this.xr.Read())
					return;
			}
			
			// Skips text and other content until the next start or end tag.
			while (true)
			{
				if (this.xr.MoveToContent() == XmlNodeType.EndElement)
					break;
				if (this.xr.IsStartElement())
					break;
				if (this.xr.IsEmptyElement)
					break;
				if (!this.xr.Read())
					return;
			}
			
			this.expanded = string.Equals((string)oldValue, this.xr.Name, StringComparison.OrdinalIgnoreCase);
		}
		
		protected override string GetNodeName (object node)
		{
			return (string)node;
		}

		protected override string GetAttributeValue(string name)
		{
			return this.xr.GetAttribute(name);
		}

		protected override IEnumerable Childs
		{
			get
			{
				return new XmlChildEnumerator(this.xr);
			}
		}

		protected override void CloseValue(object oldValue)
		{
		}

		public override void Close()
		{
			if (this.xr != null)
				this.xr.Close();

			base.Close();
		}

		private sealed class XmlChildEnumerator : IEnumerator, IEnumerable
		{
			private XmlReader reader;

			public XmlChildEnumerator(XmlReader reader)
			{
				this.reader = reader;
			}

			object IEnumerator.Current
			{
				get
				{
					return this.reader.Name;
				}
			}

			bool IEnumerator.MoveNext()
			{
				XmlReader r = this.reader;
				
				if (!r.Read())
					return false;

				XmlNodeType nt = r.MoveToContent();
				
				if (nt == XmlNodeType.EndElement)
					return false;
					
				if (!r.IsEmptyElement)
					return true;

				// Empty elements without attributes carry no data and are skipped by recursing, so
				// <A/> is passed over while <A x="1"/> is returned.
				return r.AttributeCount > 0 || ((IEnumerator)this).MoveNext();
			}

			void IEnumerator.Reset()
			{
				// The reader is forward-only, so enumeration cannot restart.
				throw new NotSupportedException();
			}

			public IEnumerator GetEnumerator()
			{
				return this;
			}
		}
	}
}
