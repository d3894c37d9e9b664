#region Using directives

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Text;

using System.Windows.Forms;

#endregion

namespace SysaVo.WinForms.Internal.UI
{
	/// <summary>
	/// A UserControl that allows the user to specify a time
	/// </summary>
	[DefaultEvent("ValueChanged")]
	public class TimeSpanEditUserControl : UserControl
	{
		#region Constructor

		/// <summary>
		/// Constructor
		/// </summary>
		public TimeSpanEditUserControl()
		{
			this.InitializeComponent();

			// Initialize values.
			m_TimeSpan = new TimeSpan(0, 0, 0);
			m_MinTimeSpan = new TimeSpan(0, 0, 0);
			m_MaxTimeSpan = TimeSpan.MaxValue;
			m_Format = "d 'days' h:m:s";

			PopulateDisplay();

			// Setup our focus handling.
			// Really this control is a collection of controls
			// and only one of them has focus at any given time.
			m_txtDisplay.GotFocus += new System.EventHandler( m_txtDisplay_GotFocus );
			m_txtDisplay.LostFocus += new EventHandler( m_txtDisplay_LostFocus );
		}

		#endregion

		#region Event Delegates

		#region m_txtDisplay_LostFocus

		private void m_txtDisplay_LostFocus( object sender, EventArgs e )
		{
			// If focus is lost my the m_txtDisplay and we are not 
			// focused then really we've lost focus.
			if ( !this.Focused )
				base.OnLostFocus(e);
		}

		#endregion

		#region m_txtDisplay_GotFocus Method

		private void m_txtDisplay_GotFocus( object sender, EventArgs e )
		{
			base.OnGotFocus(e);
		}

		#endregion

		#endregion

		#region OnValueChanged Method

		private void OnValueChanged()
		{
			if ( ValueChanged != null )
				ValueChanged.Invoke( this, new EventArgs() );
		}

		#endregion

		#region PopulateDisplay Method

		private void PopulateDisplay()
		{
			string Format = this.Format;

			if( string.IsNullOrEmpty( Format ) )
				return;

			// Segments are rebuilt from scratch on every call, so Start/End offsets always match
			// the current display text; any stale DisplaySegment reference from before this call
			// no longer belongs to m_Segments.
			m_Segments = new SegmentCollection();
			StringBuilder sb = new StringBuilder();

			bool IsInLiteral = false;
			string strCommand = string.Empty;

			// Loop through the characters of the format string, and 
			// build the display string according to the commands.
			foreach ( char c in Format.ToCharArray() )
			{
				// Add the character if literal.
				if ( IsInLiteral )
				{
					if ( c == '\'' )
					{
						IsInLiteral = !IsInLiteral;
						continue;
					}
					else
					{
						sb.Append( c );
						continue;
					}
				}

				// Collect the commands
				if ( ".': ".IndexOf( c ) == -1 )
				{
					strCommand += c;
					continue;
				}

				if ( !string.IsNullOrEmpty( strCommand ) )
				{
					AddSegmentAndDisplayString( strCommand, sb );
					strCommand = string.Empty;
				}

				if ( c == '\'' )
					IsInLiteral = !IsInLiteral;
				else
					sb.Append( c );
			}

			// A command at the very end of the format has no separator after it, so it has to be
			// flushed here or the last segment would be dropped.
			if ( !string.IsNullOrEmpty( strCommand ) )
				AddSegmentAndDisplayString( strCommand, sb );

			// Populate the display.
			m_txtDisplay.Text = sb.ToString();
		}

		#region AddSegmentAndDisplayString Method

		private void AddSegmentAndDisplayString( string strCommand, StringBuilder sb )
		{
			int nValue;
			DisplaySegment Segment = ConstructFromFormat( strCommand );

			switch ( Segment.GetUnit() )
			{
				case TimeUnit.Days:
					nValue = Value.Days;
					break;
				case TimeUnit.Hours:
					nValue = Value.Hours;
					break;
				case TimeUnit.Minutes:
					nValue = Value.Minutes;
					break;
				case TimeUnit.Seconds:
					nValue = Value.Seconds;
					break;
				case TimeUnit.Milliseconds:
					nValue = Value.Milliseconds;
					break;
				default:
					throw new NotSupportedException(string.Format("Command not found '{0}'", strCommand));
			}

			// Days and milliseconds pad to three digits, the rest to two; with 1 day 2:03:04 and
			// format "d 'days' h:m:s" the display becomes "001 days 02:03:04". Values wider than
			// the pad, such as 1000 days, simply make the segment longer.
			string DisplayString = nValue.ToString(Segment.GetFormat());
			// Start and End are character offsets into the display string, and End is one past the
			// last digit, so "001" at offset 0 has Start 0 and End 3.
			Segment.SetStart(sb.Length);
			sb.Append(DisplayString);
			Segment.SetEnd(Segment.GetStart() + DisplayString.Length);
			m_Segments.Add(Segment);
		}

		#endregion

		#region ConstructFromFormat Method

		/// <summary>
		/// The token only selects the unit and padding; "d", "dd" and "ddd" all give the same
		/// three-digit day segment.
		/// </summary>
		private DisplaySegment ConstructFromFormat( string strFormat )
		{
			DisplaySegment Segment = null;

			switch ( strFormat )
			{
				case "d":
				case "dd":
				case "ddd":
					Segment = new DisplaySegment();
					Segment.SetToken( strFormat );
					Segment.SetUnit( TimeUnit.Days );
					Segment.SetFormat( "000" );
					break;
				case "h":
				case "hh":
					Segment = new DisplaySegment();
					Segment.SetToken( strFormat );
					Segment.SetUnit( TimeUnit.Hours );
					Segment.SetFormat( "00" );
					break;
				case "m":
				case "mm":
					Segment = new DisplaySegment();
					Segment.SetToken( strFormat );
					Segment.SetUnit( TimeUnit.Minutes );
					Segment.SetFormat( "00" );
					break;
				case "s":
				case "ss":
					Segment = new DisplaySegment();
					Segment.SetToken( strFormat );
					Segment.SetUnit( TimeUnit.Seconds );
					Segment.SetFormat( "00" );
					break;
				case "f":
				case "ff":
				case "fff":
					Segment = new DisplaySegment();
					Segment.SetToken( strFormat );
					Segment.SetUnit( TimeUnit.Milliseconds );
					Segment.SetFormat( "000" );
					break;
				default:
					throw new NotSupportedException( string.Format( "Command not found '{0}'", strFormat ) );
			}

			return Segment;
		}

		#endregion

		#endregion

		#region Segment Modification

		#region UpdateSegmentText Method

		private void UpdateSegmentText( int nNewValue )
		{
			int nSelectedSegmentIndex = m_txtDisplay.SelectionStart;
			int nSelectedSegmentLength = m_txtDisplay.SelectionLength;
			UpdateSelectedSegment( nNewValue, nSelectedSegmentIndex, nSelectedSegmentLength, true );
		}

		/// <summary>
		/// nNewValue is a delta added to the current value, not an absolute value. Because it is
		/// added through Value, the result is clamped to MinValue/MaxValue and carries over into
		/// other units, so adding 1 minute to 0:59 gives 1:00.
		/// </summary>
		private void UpdateSelectedSegment( int nNewValue, int nSegmentIndex, int nSegmentLength, bool bReselectAfterInsert )
		{
			DisplaySegment SelectedSegment = m_Segments.SegmentAt( nSegmentIndex );

			if ( SelectedSegment == null )
				return;

			// Add the amount to the unit of the selected segment.
			switch ( SelectedSegment.GetUnit() )
			{
				case TimeUnit.Days:
					// Setting Value calls PopulateDisplay, which replaces m_Segments;
					// SelectedSegment keeps its old offsets afterwards, which only match while the
					// display text keeps the same layout.
					Value = m_TimeSpan.Add( new TimeSpan( nNewValue, 0, 0, 0 ) );
					break;
				case TimeUnit.Hours:
					Value = m_TimeSpan.Add( new TimeSpan( nNewValue, 0, 0 ) );
					break;
				case TimeUnit.Minutes:
					Value = m_TimeSpan.Add( new TimeSpan( 0, nNewValue, 0 ) );
					break;
				case TimeUnit.Seconds:
					Value = m_TimeSpan.Add( new TimeSpan( 0, 0, nNewValue ) );
					break;
				case TimeUnit.Milliseconds:
					Value = m_TimeSpan.Add( new TimeSpan( 0, 0, 0, 0, nNewValue ) );
					break;
			}

			if ( bReselectAfterInsert )
			{
				// Select the whole segment that was changed.
				m_txtDisplay.SelectionStart = SelectedSegment.GetStart();
				m_txtDisplay.SelectionLength = SelectedSegment.GetEnd() - SelectedSegment.GetStart();
			}
			else
			{
				m_txtDisplay.SelectionStart = nSegmentIndex;
				m_txtDisplay.SelectionLength = nSegmentLength;
			}
		}

		#endregion

		#region SetValueOfSelectedSegmentValue Method

		private void SetValueOfSelectedSegmentValue( char cValue, int nSelectionIndex )
		{
			DisplaySegment SelectedSegment = m_Segments.SegmentAt( nSelectionIndex );

			if ( SelectedSegment == null )
				return;

			// Determine the position that receives the typed character.
			int nEndIndex;

			// With a selection, the typed character lands on the last selected position within
			// this segment; without one, it overwrites the character at the caret.
			if ( m_txtDisplay.SelectionLength != 0 )
				nEndIndex = Math.Min( nSelectionIndex + m_txtDisplay.SelectionLength - 1, SelectedSegment.GetEnd() - 1 );
			else
				nEndIndex = nSelectionIndex;

			// Construct the new segment string. Selected characters before the
			// typed character are cleared to 0, the rest is kept as displayed.
			string strSegmentValue = string.Empty;

			for ( int i = SelectedSegment.GetStart(); i < SelectedSegment.GetEnd(); i++ )
			{
				// Example: segment "45" selected in full and "7" typed gives "07", since the first
				// selected digit is cleared and the typed digit takes the last one.
				if ( i >= nSelectionIndex && i < nEndIndex )
					strSegmentValue += '0';
				else if ( i == nEndIndex )
					strSegmentValue += cValue;
				else
					strSegmentValue += m_txtDisplay.Text[i];
			}

			// Get an int out of strSegmentValue and turn it into the
			// difference to the current value of the segment's unit.
			int nNewValue = int.Parse( strSegmentValue );

			switch ( SelectedSegment.GetUnit() )
			{
				case TimeUnit.Days:
					nNewValue -= m_TimeSpan.Days;
					break;
				case TimeUnit.Hours:
					nNewValue -= m_TimeSpan.Hours;
					break;
				case TimeUnit.Minutes:
					nNewValue -= m_TimeSpan.Minutes;
					break;
				case TimeUnit.Seconds:
					nNewValue -= m_TimeSpan.Seconds;
					break;
				case TimeUnit.Milliseconds:
					nNewValue -= m_TimeSpan.Milliseconds;
					break;
			}

			// Update the value and place the caret after the typed character.
			UpdateSelectedSegment( nNewValue, ++nEndIndex, 0, false );

			// At the end of the segment, move on to the next segment.
			if ( nEndIndex == SelectedSegment.GetEnd() )
			{
				int nIndexOfNextSegment = m_Segments.IndexOf( SelectedSegment ) + 1;

				if ( nIndexOfNextSegment < m_Segments.Count )
					m_txtDisplay.SelectionStart = m_Segments[nIndexOfNextSegment].GetStart();
			}
		}

		#endregion

		#region UpSelection Method

		private void UpSelection( int nPosition )
		{
			// At position 0 there is nothing to the left, so the caret stays.
			if ( nPosition == 0 )
				return;

			// The caret moves one character left first; if that lands between segments it is then
			// snapped to the end of the previous segment, so separators and literal text are
			// skipped.
			nPosition--;

			// Walk the segments backwards to find the one at or before the position.
			List<DisplaySegment> Segments = new List<DisplaySegment>( m_Segments );
			Segments.Reverse();

			foreach ( DisplaySegment Segment in Segments )
			{
				// Between segments, go to the end of the previous segment.
				if ( nPosition >= Segment.GetEnd() )
				{
					nPosition = Segment.GetEnd();
					break;
				}

				if ( nPosition >= Segment.GetStart() )
					break;
			}

			// Before the first segment there is nothing editable, so the caret is held at its
			// start. This indexes m_Segments[0], so at least one segment must exist.
			if ( nPosition < m_Segments[0].GetStart() )
				nPosition = m_Segments[0].GetStart();

			m_txtDisplay.SelectionStart = nPosition;
			m_txtDisplay.SelectionLength = 0;
		}

		#endregion

		#region DownSelection Method

		private void DownSelection( int nPosition )
		{
			// Mirror of UpSelection: step one character right, then snap forward to the start of
			// the next segment if the caret falls in a gap, and never go past the last segment's
			// end.
			nPosition++;

			// Find the segment at or after the position.
			foreach ( DisplaySegment Segment in m_Segments )
			{
				// Between segments, go to the start of the next segment.
				if ( nPosition <= Segment.GetStart() )
				{
					nPosition = Segment.GetStart();
					break;
				}

				if ( nPosition <= Segment.GetEnd() )
					break;
			}

			DisplaySegment LastSegment = m_Segments[m_Segments.Count - 1];

			if ( nPosition > LastSegment.GetEnd() )
				nPosition = LastSegment.GetEnd();

			m_txtDisplay.SelectionStart = nPosition;
			m_txtDisplay.SelectionLength = 0;
		}

		#endregion

		#region m_udTimeSpan_ValueChanged Method

		private void m_udTimeSpan_ValueChanged( object sender, EventArgs e )
		{
			// The spin button's range is -1 to 1 and it is reset to 0 after every change, so each
			// click shows up here as a single +1 or -1 delta for the selected segment.
			int delta = ( int ) m_udTimeSpan.Value;

			if ( delta != 0 )
			{
				UpdateSegmentText( delta );

				// Resetting to 0 raises ValueChanged again, but with a delta of 0, so that second
				// call changes nothing.
				m_udTimeSpan.Value = 0;
			}

			// The spin button is not a tab stop; after a click, focus and the previous selection
			// are handed back to the text box so typing continues in the same segment.
			if ( m_udTimeSpan.Focused )
			{
				int selectionStart = m_txtDisplay.SelectionStart;
				int selectionLength = m_txtDisplay.SelectionLength;

				m_txtDisplay.Focus();
				m_txtDisplay.SelectionStart = selectionStart;
				m_txtDisplay.SelectionLength = selectionLength;
			}
		}

		#endregion

		#region m_txtDisplay_KeyDown Method

		private void m_txtDisplay_KeyDown( object sender, KeyEventArgs e )
		{
            // Every key handled below sets SuppressKeyPress, so the TextBox never edits its own
            // text; all changes go through the segment logic.
            if (e.Handled)
                return;

            // Intercept keys that need navigation.  All other keys go
			// to the KeyPress handler.
			int nOverBy = 0;
            Keys k = e.KeyCode;

            switch (k)
            {
                case Keys.Left:
                    UpSelection(m_txtDisplay.SelectionStart);
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    break;
                case Keys.Right:
                    DownSelection(m_txtDisplay.SelectionStart + m_txtDisplay.SelectionLength);
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    break;
                case Keys.Up:
                    UpdateSegmentText(1);
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    break;
                case Keys.Down:
                    UpdateSegmentText(-1);
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    break;
                case Keys.Back:
                    nOverBy = m_txtDisplay.SelectionStart;

                    if (m_txtDisplay.SelectionLength == 0)
                    {
                        // Without a selection, Backspace acts on the character left of the caret,
                        // so it is zeroed and the caret moves back onto it; Math.Max keeps the
                        // caret from going below 0.
                        nOverBy--;
                    }

                    SetValueOfSelectedSegmentValue('0', nOverBy);
                    m_txtDisplay.SelectionStart = Math.Max(0, nOverBy);
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    break;
                case Keys.Delete:
                    int nSelectionIndex = m_txtDisplay.SelectionStart;
                    SetValueOfSelectedSegmentValue('0', nSelectionIndex);
                    m_txtDisplay.SelectionStart = nSelectionIndex;
                    e.Handled = true;
                    e.SuppressKeyPress = true;
                    break;
            }
		}

		#endregion

		#region m_txtDisplay_KeyPress Method

		private void m_txtDisplay_KeyPress( object sender, KeyPressEventArgs e )
		{
			if ( e.Handled )
				return;

			char c = e.KeyChar;

			// KeyPress is always marked handled, so non-digits are swallowed and the display text
			// can only change through PopulateDisplay.
			if ( c >= '0' && c <= '9' )
				SetValueOfSelectedSegmentValue( c, m_txtDisplay.SelectionStart );

			e.Handled = true;
		}

		#endregion

		#region m_txtDisplay_MouseUp

		private void m_txtDisplay_MouseUp( object sender, MouseEventArgs e )
		{
			// Only a selection made with the mouse is extended to a whole segment.
			if ( m_txtDisplay.SelectionLength <= 0 )
				return;

			int nPosition = m_txtDisplay.SelectionStart;
			DisplaySegment Segment = m_Segments.SegmentAt( nPosition );

			// Look for a segment to the right of the selection start.
			while ( Segment == null && nPosition < m_txtDisplay.Text.Length )
				Segment = m_Segments.SegmentAt( ++nPosition );

			// Otherwise look for a segment to the left.
			if ( Segment == null )
			{
				nPosition = m_txtDisplay.SelectionStart;

				while ( Segment == null && nPosition >= 0 )
					Segment = m_Segments.SegmentAt( --nPosition );
			}

			if ( Segment == null )
				return;

			m_txtDisplay.SelectionStart = Segment.GetStart();
			m_txtDisplay.SelectionLength = Segment.GetEnd() - Segment.GetStart();
		}

		#endregion

		#endregion

		#region Event Delegates

		#region m_txtDisplay_Enter Method

		private void m_txtDisplay_Enter( object sender, EventArgs e )
		{
			m_txtDisplay.SelectionLength = 0;
		}

		#endregion

		#region m_txtDisplay_Leave Method

		private void m_txtDisplay_Leave( object sender, EventArgs e )
		{
			m_txtDisplay.SelectionLength = 0;
		}

		#endregion

		#endregion

		#region Event Overrides

		#region OnLostFocus

		/// <summary>
		/// Focus leaves the text box whenever it moves inside this control as well, so the real
		/// LostFocus is raised only from m_txtDisplay_LostFocus once this control is not focused.
		/// </summary>
		protected override void OnLostFocus( EventArgs e )
		{
			// Don't call base.OnLostFocus, because m_txtDisplay will
			// call this event. Instead do nothing and let the
			// m_txtDisplay_LostFocus delegate call base.OnLostFocus
			// when this control actually loses focus.
		}

		#endregion

		#region OnGotFocus

		protected override void OnGotFocus( EventArgs e )
		{
			// We always want to delegate focus to the individual 
			// controls of the collection.
			m_txtDisplay.Focus();
		}

		#endregion

		#endregion

		#region Properties

		#region Text

		/// <summary>
		/// The text is always generated from Value and Format, so a setter would have nothing to
		/// store.
		/// </summary>
		public override string Text
		{
			// The text is read from our m_txtDisplay component;
			// setting it has no effect.
			get
			{
				return m_txtDisplay.Text;
			}
			set
			{
			}
		}

		#endregion

		#region Height

		public new int Height
		{
			get
			{
				return base.Height;
			}
			set
			{
				// Always ensure that the height of the spin button
				// and text box are the same.
				m_txtDisplay.Height = value;
				m_udTimeSpan.Height = value;
				base.Height = value;
			}
		}

		#endregion

		#region Width

		public new int Width
		{
			get
			{
				return base.Width;
			}
			set
			{
				// Width of our spin button should always be 18,
				// The rest to the text box.
				if ( value > 18 )
				{
					m_udTimeSpan.Width = 18;
					m_txtDisplay.Width = value - 18;
				}
				else
				{
					m_udTimeSpan.Width = value;
					m_txtDisplay.Width = 0;
				}

				base.Width = value;
			}
		}

		#endregion

		#region Value (of type TimeSpan)

		public TimeSpan Value
		{
			get { return m_TimeSpan; }
			set
			{
				// Out-of-range values are clamped rather than rejected, and ValueChanged is raised
				// only when the stored value really changes.
				if ( value < m_MinTimeSpan )
					value = m_MinTimeSpan;
				else if ( value > m_MaxTimeSpan )
					value = m_MaxTimeSpan;

				if ( m_TimeSpan != value )
				{
					m_TimeSpan = value;
					// ValueChanged is raised before the display is rebuilt, so handlers reading
					// Text at this point still see the old display.
					OnValueChanged();
					PopulateDisplay();
				}
			}
		}

		#endregion

		#region MinValue (of type TimeSpan)

		public TimeSpan MinValue
		{
			get { return m_MinTimeSpan; }
			set
			{
				// Enforce valid ranges.  If we need to shorten
				// the Value to fit the new range, go for it.
				if ( value > m_MaxTimeSpan )
					throw new ArgumentException();
				else
				{
					if ( Value < value )
						Value = value;

					m_MinTimeSpan = value;
				}
			}
		}

		#endregion

		#region MaxValue (of type TimeSpan)

		public TimeSpan MaxValue
		{
			get { return m_MaxTimeSpan; }
			set
			{
				// Enforce valid ranges.  If we need to shorten
				// the Value to fit the new range, go for it.
				if ( value < m_MinTimeSpan )
					throw new ArgumentException();
				else
				{
					// Value is clamped before the new maximum is stored, for the same reason as in
					// MinValue.
					if ( Value > value )
						Value = value;

					m_MaxTimeSpan = value;
				}
			}
		}

		#endregion

		#region Format

		public string Format
		{
			get { return m_Format; }
			set
			{
				// Expand the standard format specifiers.

				if ( value == "G" )
					m_Format = "d h:m:s.f";
				else if ( value == "g" )
					m_Format = "h:m:s";
				else
					m_Format = value;

				PopulateDisplay();
			}
		}

		#endregion

		#endregion

		#region Events

		#region ValueChanged

		public event EventHandler ValueChanged;

		#endregion

		#region m_txtDisplay_TextChanged

		private void m_txtDisplay_TextChanged( object sender, EventArgs e )
		{
			// Raise the TextChanged event of this control when the
			// text of m_txtDisplay changes.
			OnTextChanged( e );
		}

		#endregion

		#endregion

		#region Dispose

		protected override void Dispose( bool disposing )
		{
			if ( disposing && ( components != null ) )
				components.Dispose();

			base.Dispose(disposing);
		}

		#endregion

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.m_udTimeSpan = new System.Windows.Forms.NumericUpDown();
			this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
			this.m_txtDisplay = new System.Windows.Forms.TextBox();
			((System.ComponentModel.ISupportInitialize)(this.m_udTimeSpan)).BeginInit();
			this.flowLayoutPanel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// m_udTimeSpan
			// 
			this.m_udTimeSpan.Location = new System.Drawing.Point( 142, 3 );
			this.m_udTimeSpan.Margin = new System.Windows.Forms.Padding( 0, 3, 0, 3 );
			this.m_udTimeSpan.Maximum = new decimal( new int[] {
            1,
            0,
            0,
            0} );
			this.m_udTimeSpan.Minimum = new decimal( new int[] {
            1,
            0,
            0,
            -2147483648} );
			this.m_udTimeSpan.Name = "m_nudTimeSpan";
			this.m_udTimeSpan.Size = new System.Drawing.Size( 18, 20 );
			this.m_udTimeSpan.TabIndex = 1;
			this.m_udTimeSpan.TabStop = false;
			this.m_udTimeSpan.ValueChanged += new System.EventHandler( this.m_udTimeSpan_ValueChanged );
			// 
			// flowLayoutPanel1
			// 
			this.flowLayoutPanel1.Controls.Add( this.m_txtDisplay );
			this.flowLayoutPanel1.Controls.Add( this.m_udTimeSpan );
			this.flowLayoutPanel1.Dock = DockStyle.Fill;
			this.flowLayoutPanel1.Location = new System.Drawing.Point( 0, 0 );
			this.flowLayoutPanel1.Name = "flowLayoutPanel1";
			this.flowLayoutPanel1.Size = new System.Drawing.Size( 160, 26 );
			this.flowLayoutPanel1.TabIndex = 8;
			// 
			// m_txtDisplay
			// 
			this.m_txtDisplay.BackColor = System.Drawing.SystemColors.Window;
			this.m_txtDisplay.HideSelection = false;
			this.m_txtDisplay.Location = new System.Drawing.Point( 0, 3 );
			this.m_txtDisplay.Margin = new System.Windows.Forms.Padding( 0, 3, 0, 3 );
			this.m_txtDisplay.Name = "m_txtDisplay";
			this.m_txtDisplay.Size = new System.Drawing.Size( 142, 20 );
			this.m_txtDisplay.TabIndex = 11;
			this.m_txtDisplay.TextChanged += new System.EventHandler( this.m_txtDisplay_TextChanged );
			this.m_txtDisplay.Enter += new System.EventHandler( this.m_txtDisplay_Enter );
			this.m_txtDisplay.KeyDown += new System.Windows.Forms.KeyEventHandler( this.m_txtDisplay_KeyDown );
			this.m_txtDisplay.KeyPress += new System.Windows.Forms.KeyPressEventHandler( this.m_txtDisplay_KeyPress );
			this.m_txtDisplay.Leave += new System.EventHandler( this.m_txtDisplay_Leave );
			this.m_txtDisplay.MouseUp += new System.Windows.Forms.MouseEventHandler( this.m_txtDisplay_MouseUp );
			// 
			// TimeSpanEditUserControl
			// 
			this.Controls.Add( this.flowLayoutPanel1 );
			this.Name = "TimeSpanEditUserControl";
			this.Size = new System.Drawing.Size( 160, 26 );
			((System.ComponentModel.ISupportInitialize)(this.m_udTimeSpan)).EndInit();
			this.flowLayoutPanel1.ResumeLayout( false );
			this.flowLayoutPanel1.PerformLayout();
			this.ResumeLayout( false );

		}

		#endregion

		#region Variables

		/// <summary>
		/// A constant value to indicate the size of spin buttons.
		/// </summary>
		private const int SPINBUTTON_WIDTH = 18;

		/// <summary>
		/// Characters in these strings are interpreted as 
		/// commands. 
		/// </summary>
		/// <remarks>
		/// Unless these characters are escaped, in which
		/// case they are literal text.
		/// </remarks>
		private const string COMMAND_SEGMENTS = ".': ";

		/// <summary>
		/// A collection of segments that make up the display of the control.
		/// </summary>
		private SegmentCollection m_Segments;

		/// <summary>
		/// Value as contained internally.
		/// </summary>
		private TimeSpan m_TimeSpan;

		/// <summary>
		/// Min TimeSpan of the TimeSpan.
		/// </summary>
		private TimeSpan m_MinTimeSpan;

		/// <summary>
		/// Max TimeSpan of the TimeSpan.
		/// </summary>
		private TimeSpan m_MaxTimeSpan;

		/// <summary>
		/// Format of the TimeSpanEditControl string.
		/// </summary>
		/// <remarks>
		/// This does not necessarily mean that the string will be
		/// in this format, it does mean that editing of the
		/// string is bound by this format.
		/// </remarks>
		private string m_Format;

		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.NumericUpDown m_udTimeSpan;
		private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
		private System.Windows.Forms.TextBox m_txtDisplay;

		#endregion

		#region DisplaySegment

		/// <summary>
		/// A single editable part of the display string.
		/// </summary>
		private class DisplaySegment
		{
			#region Fields

			private string m_Token;
			private TimeUnit m_Unit;
			private string m_Format;
			private int m_Start;
			private int m_End;

			#endregion

			#region Accessors

			/// <summary>
			/// Gets the format command that produced the segment.
			/// </summary>
			public string GetToken()
			{
				return m_Token;
			}

			/// <summary>
			/// Sets the format command that produced the segment.
			/// </summary>
			public void SetToken( string value )
			{
				m_Token = value;
			}

			/// <summary>
			/// Gets the time unit shown by the segment.
			/// </summary>
			public TimeUnit GetUnit()
			{
				return m_Unit;
			}

			/// <summary>
			/// Sets the time unit shown by the segment.
			/// </summary>
			public void SetUnit( TimeUnit value )
			{
				m_Unit = value;
			}

			/// <summary>
			/// Gets the numeric format used to display the segment's value.
			/// </summary>
			public string GetFormat()
			{
				return m_Format;
			}

			/// <summary>
			/// Sets the numeric format used to display the segment's value.
			/// </summary>
			public void SetFormat( string value )
			{
				m_Format = value;
			}

			/// <summary>
			/// Gets the index at which the segment begins.
			/// </summary>
			public int GetStart()
			{
				return m_Start;
			}

			/// <summary>
			/// Sets the index at which the segment begins.
			/// </summary>
			public void SetStart( int value )
			{
				m_Start = value;
			}

			/// <summary>
			/// Gets the index at which the segment ends.
			/// </summary>
			public int GetEnd()
			{
				return m_End;
			}

			/// <summary>
			/// Sets the index at which the segment ends.
			/// </summary>
			public void SetEnd( int value )
			{
				m_End = value;
			}

			#endregion

			#region Overrides

			public override bool Equals( object obj )
			{
				DisplaySegment segment = obj as DisplaySegment;

				if ( segment == null )
				{
					return false;
				}

				if ( GetToken() != segment.GetToken() )
					return false;

				if ( GetUnit() != segment.GetUnit() )
					return false;

				if ( GetFormat() != segment.GetFormat() )
					return false;

				if ( GetStart() != segment.GetStart() )
					return false;

				return GetEnd() == segment.GetEnd();
			}

			/// <summary>
			/// Equals compares field values but the hash comes from object identity, so two equal
			/// segments can hash differently; IndexOf on the collection uses Equals.
			/// </summary>
			public override int GetHashCode()
			{
				return base.GetHashCode();
			}

			#endregion
		}

		#endregion

		#region SegmentCollection

		/// <summary>
		/// SegmentCollection represents a collection of segments. A single segment
		/// is the smallest part the DisplayString that can be navigated to and updated.
		/// </summary>
		private class SegmentCollection : Collection < DisplaySegment >
		{
			#region Constructor

			/// <summary>
			/// Constructor
			/// </summary>
			public SegmentCollection()
			{
			}

			#endregion

			#region SegmentAt

			/// <summary>
			/// Finds the segment that spans the given position of the display string.
			/// </summary>
			/// <param name="nIndex">The position to look at.</param>
			/// <returns>The segment, or null if no segment spans the position.</returns>
			public DisplaySegment SegmentAt( int nIndex )
			{
				DisplaySegment ReturnValue = null;
				foreach ( DisplaySegment Segment in this )
				{
					// End is inclusive here, so a caret right after a segment's last digit still
					// counts as inside that segment. For adjacent segments the earlier one wins,
					// since the search stops at the first match.
					if ( Segment.GetStart() <= nIndex && Segment.GetEnd() >= nIndex )
					{
						ReturnValue = Segment;
						break;
					}
				}

				return ReturnValue;
			}

			#endregion
		}

		#endregion

		#region TimeUnit

		/// <summary>
		/// The unit of time a segment displays.
		/// </summary>
		private enum TimeUnit
		{
			Days = 0,
			Hours = 1,
			Minutes = 2,
			Seconds = 3,
			Milliseconds = 4,
		}

		#endregion
	}
}
