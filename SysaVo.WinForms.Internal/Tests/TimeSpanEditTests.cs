/*
 * Exercises the time span editor by setting Value, Format and MaxValue and by feeding characters
 * into its inner text box through the protected OnKeyPress handler. The default format lays the
 * value out as "001 days 02:03:04", with the hours starting at caret position 9 and the minutes at
 * 12, which the typing tests use as their caret positions. They check that digits replace the
 * segment's characters, carry over into the next unit, clear a selection, clamp at MaxValue and
 * move the caret on, that other characters change nothing, and that an unknown format command
 * throws.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using SysaVo.WinForms.Internal.UI;
using Xunit;

namespace SysaVo.WinForms.Internal.Tests
{
	public class TimeSpanEditTests
	{
		private static TextBox Display(TimeSpanEditUserControl editor)
		{
			// Relies on the text box being the first child of the editor's first child control.
			return (TextBox)editor.Controls[0].Controls[0];
		}

		/// <summary>
		/// Types characters into the display at a caret position, as the keyboard would.
		/// </summary>
		private static void Type(TimeSpanEditUserControl editor, int caret, int selectionLength, string keys)
		{
			TextBox display = Display(editor);
			display.SelectionStart = caret;
			display.SelectionLength = selectionLength;
			// OnKeyPress is protected, so it is called through reflection; each character then
			// goes through the same handler as typing, without a real window message.
			MethodInfo onKeyPress = typeof(Control).GetMethod("OnKeyPress", BindingFlags.Instance | BindingFlags.NonPublic);
			foreach (char key in keys)
				onKeyPress.Invoke(display, new object[] { new KeyPressEventArgs(key) });
		}

		[Theory]
		[InlineData("d 'days' h:m:s", "001 days 02:03:04")]
		[InlineData("G", "001 02:03:04.005")]
		[InlineData("g", "02:03:04")]
		[InlineData("hh'h' mm'm'", "02h 03m")]
		public void Value_IsFormattedIntoSegments(string format, string expected)
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				editor.Value = new TimeSpan(1, 2, 3, 4, 5);
				editor.Format = format;

				Assert.Equal(expected, editor.Text);
			}
		}

		[Fact]
		public void TypedDigits_AreParsedIntoTheSegmentsUnit_AndMoveOnToTheNextSegment()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				// Format is not set, so the default format produces the "001 days 02:03:04" layout
				// the caret positions refer to.
				editor.Value = new TimeSpan(1, 2, 3, 4);

				// "001 days 02:03:04": the hours start at 9, the minutes at 12.
				Type(editor, 9, 0, "1530");

				Assert.Equal(new TimeSpan(1, 15, 30, 4), editor.Value);
				Assert.Equal("001 days 15:30:04", editor.Text);
				// After the last minute digit the caret moves on to the seconds.
				Assert.Equal(15, Display(editor).SelectionStart);
			}
		}

		[Fact]
		public void TypedValueBeyondTheUnit_CarriesIntoTheNextUnit()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				editor.Value = new TimeSpan(1, 2, 3, 4);

				// The minutes become 93, which is 1 hour 33 minutes.
				Type(editor, 12, 0, "9");

				Assert.Equal(new TimeSpan(1, 3, 33, 4), editor.Value);
				Assert.Equal("001 days 03:33:04", editor.Text);
			}
		}

		[Fact]
		public void DigitTypedOverSelectedSegment_ClearsTheSelectedDigitsBeforeIt()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				editor.Value = new TimeSpan(0, 2, 45, 4);

				// The selection covers "45", the two minute digits; typing 7 clears the selected
				// digits and leaves 7 minutes.
				Type(editor, 12, 2, "7");

				Assert.Equal(new TimeSpan(0, 2, 7, 4), editor.Value);
			}
		}

		[Fact]
		public void ParsedValueAboveMaxValue_IsClamped()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				editor.MaxValue = new TimeSpan(0, 10, 0, 0);
				editor.Value = new TimeSpan(0, 2, 3, 4);

				// The hours "02" become "92" like the minutes in the carry test, which is past the
				// 10-hour MaxValue, so the value stops at 10 hours.
				Type(editor, 9, 0, "9");

				Assert.Equal(new TimeSpan(0, 10, 0, 0), editor.Value);
				Assert.Equal("000 days 10:00:00", editor.Text);
			}
		}

		[Fact]
		public void NonDigitKey_LeavesTheValue()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				editor.Value = new TimeSpan(1, 2, 3, 4);

				// Neither 'a' nor '-' is a digit, so both are ignored.
				Type(editor, 9, 0, "a-");

				Assert.Equal(new TimeSpan(1, 2, 3, 4), editor.Value);
				Assert.Equal("001 days 02:03:04", editor.Text);
			}
		}

		[Fact]
		public void SuperscriptDigitKey_LeavesTheValue()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				editor.Value = new TimeSpan(1, 2, 3, 4);

				// '²' counts as a number for char.IsNumber but is no decimal digit.
				Type(editor, 9, 0, "\u00b2");

				Assert.Equal(new TimeSpan(1, 2, 3, 4), editor.Value);
			}
		}

		[Fact]
		public void UnknownFormatCommand_Throws()
		{
			using (TimeSpanEditUserControl editor = new TimeSpanEditUserControl())
			{
				// 'x' is no known format command, and the message names the offending character.
				NotSupportedException error = Assert.Throws<NotSupportedException>(() => editor.Format = "h:x");
				Assert.Contains("'x'", error.Message);
			}
		}
	}
}
