/*
 * Expands value macros in marker, title and tooltip text. The constructor parses the text once
 * into a list of literal strings and value tokens. Replace then formats each token with its
 * indicator's current value on every call, so the output reflects later value changes without
 * parsing again. In the text, %v inserts the displayed value and %V inserts the raw value. %v[s,i]
 * refers to indicator i of scale s on the related gauge.
 */
using System;
using System.Collections;
using System.Text;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge
{
	internal class MacroProcessor
	{
		private string m_text;
		private IHitTestTarget m_target;
		private ParsedText m_parsedText;

		public MacroProcessor(Marker marker)
			: this(marker.Text, marker)
		{
		}

		public MacroProcessor(Title title)
			: this(title.Text, title)
		{
		}

		public MacroProcessor(string text, IHitTestTarget target)
		{
			m_text = text == null ? string.Empty : text;
			m_target = target;
			m_parsedText = new ParsedText();
			Parse();
		}

		/// <summary>
		/// Default indicator for a plain %v: the target itself if it is an Indicator, else the
		/// gauge's main indicator. Otherwise the related gauge is cast to IIndicator.
		/// </summary>
		private IIndicator GetMainValue()
		{
			if (m_target is Indicator)
				return m_target as Indicator;
			if (m_target.RelatedGauge is Gauge)
				return (m_target.RelatedGauge as Gauge).MainIndicator;
			return (IIndicator) m_target.RelatedGauge;
		}

		/// <summary>
		/// On success, index is left on the macro's last character, so the caller's loop increment
		/// moves past it. For a plain %v, that is the 'v'.
		/// </summary>
		private IIndicator ParseForValue(ref int index)
		{
			// The bracket form is handled only for Gauge targets. If it does not match exactly at
			// index, null is returned, and the caller copies the '%' as literal text.
			if (m_text.Length > index + 2 && m_text[index + 2] == '[')
			{
				if (m_target.RelatedGauge is Gauge)
				{
					Gauge gauge = m_target.RelatedGauge as Gauge;
					System.Text.RegularExpressions.Regex regexp = new System.Text.RegularExpressions.Regex(@"%v\[(\d+),(\d+)\]", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
					System.Text.RegularExpressions.Match m = regexp.Match(m_text, index);
					if (m.Success && m.Index == index)
					{
						index += m.Length - 1;
						// Both indices are clamped into range. For example, %v[5,0] on a gauge
						// with 2 scales uses scale 1.
						int i1 = Math.Max(0, Math.Min(gauge.GetScales().Count - 1, Int32.Parse(m.Groups[1].Value)));
						int i2 = Math.Max(0, Math.Min(gauge.GetScale(i1).Indicators.Count - 1, Int32.Parse(m.Groups[2].Value)));
						return gauge.GetScale(i1).Indicators[i2];
					}
				}
				return null;
			}
			index++;
			return GetMainValue();
		}

		private enum ValueTokenType
		{
			UseDisplayedValue = 0,
			UseValue = 1
		}

        private struct ValueToken
        {
            private IIndicator m_value;
            private ValueTokenType m_type;

            public ValueToken(IIndicator value, ValueTokenType type)
            {
                m_type = type;
                m_value = value;
            }

            public IIndicator Value
            {
                get { return m_value; }
            }

            public ValueTokenType TokenType
            {
                get { return m_type; }
            }
        }

		private class ParsedText : IEnumerable
		{
			private ArrayList m_tokens;

			public ParsedText()
			{
				m_tokens = new ArrayList();
			}

			public IEnumerator GetEnumerator()
			{
				return m_tokens.GetEnumerator();
			}

			public void Add(ValueToken token)
			{
				m_tokens.Add(token);
			}

			/// <summary>
			/// Empty literals are skipped, so adjacent macros produce no empty entries.
			/// </summary>
			public void Add(string token)
			{
				if (token != string.Empty)
					m_tokens.Add(token);
			}

			public void Clear()
			{
				m_tokens.Clear();
			}
		}

		/// <summary>
		/// For example, "Speed: %v km/h" parses to "Speed: ", a displayed-value token and " km/h".
		/// Text with no '%' becomes a single literal.
		/// </summary>
		private void Parse()
		{
			m_parsedText.Clear();
			if (m_text == string.Empty)
				return;

			if (m_text.IndexOf('%') == -1)
			{
				m_parsedText.Add(m_text);
				return;
			}

			StringBuilder builder = new StringBuilder();
			for (int i = 0; i < m_text.Length; i++)
			{
				// The length check guarantees that i + 1 is a valid index.
				if ((i <= m_text.Length - 2) && (m_text[i] == '%') && ((m_text[i + 1] == 'v') || (m_text[i + 1] == 'V')))
				{
					ValueTokenType type = ValueTokenType.UseDisplayedValue;
					if (m_text[i + 1] == 'V')
						type = ValueTokenType.UseValue;

					IIndicator value = ParseForValue(ref i);
					if (value != null)
					{
						m_parsedText.Add(builder.ToString());
						builder.Length = 0;
						m_parsedText.Add(new ValueToken(value, type));
						continue;
					}
				}
				builder.Append(m_text[i]);
			}
			m_parsedText.Add(builder.ToString());
		}

		public string Replace()
		{
			StringBuilder builder = new StringBuilder();

			foreach (object o in m_parsedText)
			{
				if (o is string)
					builder.Append((string) o);
				else if (o is ValueToken)
				{
					ValueToken vToken = (ValueToken) o;
					// %v formats DisplayedValue and %V formats Value, both through the indicator's
					// FormatValue.
					object value = vToken.TokenType == ValueTokenType.UseDisplayedValue
						? vToken.Value.DisplayedValue
						: vToken.Value.Value;
					builder.Append(vToken.Value.FormatValue(value));
				}
			}
			return builder.ToString();
		}

		/// <summary>
		/// Uses reference comparison to report whether any parsed macro points at this indicator.
		/// </summary>
		public bool IsIndicatorLinked(Indicator indicator)
		{
			foreach (object o in m_parsedText)
			{
				if (o is ValueToken && ((ValueToken) o).Value == indicator)
					return true;
			}
			return false;
		}
	}
}
