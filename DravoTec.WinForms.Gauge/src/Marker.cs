using SysaVo.WinForms.Internal;
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Drawing.Drawing2D;
using System.Drawing.Design;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Labeling;
using DravoTec.WinForms.Gauge.Tree;
using System.Drawing.Imaging;
using System.Reflection;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Marker represents the node on scale pointing to some specified value.
	/// Markers are added to the scale's <see cref="Scale.Markers">Markers</see> collection.
	/// </summary>
	[Obfuscation( Exclude = true )]	
	public sealed class Marker : Indicator, ILabeledElement, IGaugeServiceProviderContainer
	{
		#region Constructors

		/// <summary>
		/// Creates a marker with default style.
		/// </summary>
		public Marker()
			: this( s_defaultStyle )
		{
		}

		/// <summary>
		/// Creates a new marker with the specified style.
		/// </summary>
		/// <param name="style">One of the predefined marker styles</param>
		public Marker( MarkerStyle style )
			: this( style, Color.Empty )
		{
		}

		/// <summary>
		/// Creates a new marker with the specified style and color of the filling.
		/// </summary>
		/// <param name="style">One of the predefined marker styles</param>
		/// <param name="color">Color of marker's filling</param>
		public Marker( MarkerStyle style, Color color )
			: base( color )
		{
			// The style goes through its property setter so the property manager records it as
			// set; the other fields below are assigned directly and stay unset until a setter or
			// Load touches them.
			MarkerStyle = style;
			m_size = c_defaultSize;
			m_position = c_defaultPosition;
			m_text = c_defaultText;
			// The label is created per marker and is the only nested container registered for
			// state save, restore and dirty tracking.
			m_label = new LabelAttributes( this, false );
		}

		#endregion Constructors

		#region Public Properties

		/// <summary>
		/// Gets/sets the size of the marker represented as a scale's ratio to be used for the marker's width calculation
		/// </summary>
		/// <remarks>
		/// Ratio should be in range from 1% to 500% (0.01 to 5)
		/// Width of the marker's arrow in pixels will be equal SIZE's value (in pixels) 
		/// multiplied by the length of scale's unit. For the linear scale 1 scale's unit 
		/// is 100% of the scale, for circular scale - is the whole 360 degrees circle.
		/// Default value  is 2% (0.02) of the scale.
		/// The height of the marker in pixels can be calculated multiplying its width by 
		/// 2/sqrt(3), that is approximately 3.46.
		/// </remarks>
		[NotifyParentProperty( true )]
		[ EldevexCategory( EldevexCategoryType.Layout )]
		
		[EldevexDescription( "Marker.Size" )]
		[DefaultValue( c_defaultSize )]
		[Editor( "DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof( UITypeEditor ) )]
		[Designer.Percentage( 1f, 5f )]
		public float Size
		{
			get
			{
				return m_size;
			}
			set
			{
				// Zero and negative ratios are rejected; no upper bound is enforced here, so the 1
				// to 5 range in the remarks is only suggested to the designer editor.
				if( value <= 0 )
					throw new ArgumentException( "The Size ration should be greater than zero." );

				// The setter returns the stored value, which also marks the property as set so
				// ShouldSerializeSize reports it.
				m_size = Properties.Set<float>( value, PropertyIndex.Size );
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Determines a place the indicator would be located on the scale
		/// </summary>
		[ RefreshProperties( RefreshProperties.All ), DefaultValue( c_defaultPosition ) ]
		[ EldevexCategory( EldevexCategoryType.Layout )]
		[ EldevexDescription( "Marker.Position" ) ]
		[ NotifyParentProperty( true ) ]
		public Position Position
		{
			get
			{
				return m_position;
			}
			set
			{
				// Validation runs before the value is stored, so a rejected value leaves the
				// previous position and set flag untouched.
				AutoEnum.ValidatePosition( value );
				m_position = Properties.Set<Position>( value, PropertyIndex.Position );
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Determines a place where the indicator should be located on the scale.
		/// </summary>
		/// <remarks>
		/// Values of 0 and 1 (0.0% and 100.0%) correspond to max and min values of the scale.
		/// Actually PositionCustom can be any float value, but should be between -2 and 2.
		/// In this case indicator will be shifted outside the scale at its edges 
		/// no more than twice the height of the indicator outside the scale so it can be fully seen.
		/// </remarks>
		[ NotifyParentProperty( true ) ]
		[ EldevexCategory( EldevexCategoryType.Layout )]
		
		[ EldevexDescription( "Marker.PositionCustom" ) ]
		[ DefaultValue( c_defaultPositionCustom ) ]
		[ Editor( "DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		[ DravoTec.WinForms.Gauge.Designer.Percentage( -2f, 2f ) ]
		public float PositionCustom
		{
			get
			{
				return m_positionCustom;
			}
			set
			{
				// No range check is made; values outside -2 to 2 are stored as given.
				m_positionCustom = Properties.Set<float>( value, PropertyIndex.PositionCustom );
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets/sets the text which will be displayed to the right of the marker.
		/// </summary>
		[ EldevexCategory( EldevexCategoryType.Behavior )]
		[ NotifyParentProperty( true ) ]
		[ EldevexDescription( "Marker.Text" ) ]
		[ DefaultValue( c_defaultText ) ]
		[ Editor( "DravoTec.Designer.Gauge.ToolTipEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		public string Text
		{
			get
			{
				return m_text;
			}
			set
			{
				// Null is rejected so the macro expansion in DisplayedText always has a string; an
				// empty string is accepted.
				if( value == null )
					throw new ArgumentNullException();
				m_text = Properties.Set<string>( value, PropertyIndex.Text );
				InvalidateGauge();
			}
		}


		/// <summary>
		/// Gets the text which will be displayed at runtime (macros expanded)
		/// </summary>
		[ DesignerSerializationVisibility( DesignerSerializationVisibility.Hidden ) ]
		[ Browsable( false ) ]
		public string DisplayedText
		{
			get 
			{
				// A new processor is built on each read, so the expanded text follows the current
				// value and text without caching.
				MacroProcessor stringProvider = new MacroProcessor( this );
				return stringProvider.Replace();
			}
		}


		/// <summary>
		/// Gets/sets the MarkerStyle
		/// </summary>
		/// <value>
		/// One of predefined <see cref="MarkerStyle">MarkerStyle</see>'s value 
		/// </value>
		[ EldevexCategory( EldevexCategoryType.Appearance ) ]
		[ NotifyParentProperty( true ) ]
		[ EldevexDescription( "Marker.Style" ) ]
		[ Editor( "DravoTec.Designer.Gauge.StyleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(UITypeEditor))]
		public MarkerStyle MarkerStyle
		{
			get
			{
				// Reads fall back to the default style through the property manager, which can
				// return a value different from the raw field.
				return Properties.Get<MarkerStyle>( m_markerStyle, PropertyIndex.MarkerStyle,
					s_defaultStyle );
			}
			set
			{
				m_markerStyle = Properties.Set<MarkerStyle>( value, PropertyIndex.MarkerStyle );
				InvalidateGauge();
			}
		}

		[ Browsable( false ) ]
		[Obsolete( "Property Style is obsolete. Use MarkerStyle instead." )]
		public MarkerStyle Style
		{
			get
			{
				return this.MarkerStyle;
			}
			set
			{
				this.MarkerStyle = value;
			}
		}
		
		/// <summary>
		/// Always false so the obsolete alias is never written by the designer; the value is
		/// persisted through MarkerStyle only.
		/// </summary>
		[ Obfuscation( Exclude = true ) ]
		private bool ShouldSerializeStyle()
		{
			return false;
		}

		/// <summary>
		/// Indicates if the <b>MarkerStyle</b> property should be serialized
		/// </summary>
		/// <remarks>
		/// <para>
		/// It is reserved for infrastructure use, and is not intended to be used directly from 
		/// your code.
		/// </para>
		/// </remarks>
		[EditorBrowsable( EditorBrowsableState.Never )]
		[SysaVo.WinForms.Internal.HiddenAPI]
		public bool ShouldSerializeMarkerStyle()
		{
			// Serialization depends on comparison with the default style rather than on the set
			// flag used by the other properties.
			return ! ( MarkerStyle == s_defaultStyle );
		}

		/// <summary>
		/// Restores the <b>MarkerStyle</b> property to its default value
		/// </summary>
		/// <remarks>
		/// <para>
		/// It is reserved for infrastructure use, and is not intended to be used directly from 
		/// your code.
		/// </para>
		/// </remarks>
		[EditorBrowsable( EditorBrowsableState.Never )]
		[SysaVo.WinForms.Internal.HiddenAPI]
		public void ResetMarkerStyle()
		{
			MarkerStyle = s_defaultStyle;
		}
		
		/// <summary>
		/// Gets the Label attributes that define the label's text, appearance and location.
		/// </summary>
		[ EldevexDescription( "Marker.Label" ) ]
		[ NotifyParentProperty(true), DesignerSerializationVisibility( DesignerSerializationVisibility.Content )]
		[ EldevexCategory( EldevexCategoryType.Behavior ) ]
		public LabelAttributes Label
		{
			get
			{
				return m_label;
			}
		}

		BaseSection ILabeledElement.RelatedBaseSection
		{
			get { return RelatedScale; }
		}

		IHasFormat ILabeledElement.Formatter
		{
			get { return this; }
		}
		#endregion

		#region Private Methods

		private void Repaint()
		{
			InvalidateGauge();
		}

		#endregion

		#region XML serialization

		/// <summary>
		/// Updates tree structure with Indicator information
		/// </summary>
		/// <param name="sender">The event source.</param>
		/// <param name="e">Event arguments.</param>
		internal override void rootNode_Update(Object sender, UpdateEventArgs e)
		{	
			base.rootNode_Update(sender, e);

			// A hidden marker still runs the base update but adds no leaf of its own.
			if( ! Visible )
				return;

			// The style picks the image from the resource library; the cached graphic for that
			// image then creates the leaf.
			MetaDataMarker metaDataMarker = ResourceLibrary.Current.GetMarker( MarkerStyle );
			GraphicalLeaf markerLeaf = e.Cache[ metaDataMarker.Image ].
				CreateLeaf( this, this );
			// The shadow is applied before the builder receives the leaf, so the placed marker
			// carries it.
			markerLeaf.SetShadow( ((Gauge)RelatedGauge).ShadowProvider );

			MarkerBuilder markerBuilder = new MarkerBuilder( 
				new MarkerBuilderParameters( RootNode, DisplayedText, markerLeaf, ValueDisplayed ) );
			markerBuilder.AddMarkerLeaf( new MarkerElementContainer( this ), e );
		}

		#endregion

		[ Obfuscation( Exclude = true )]
		private bool ShouldSerializeSize()
		{
			return Properties.IsSet( PropertyIndex.Size );
		}

		/// <summary>
		/// Resets the Size property.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never )]
		public void ResetSize()
		{
			m_size = Properties.Reset<float>( PropertyIndex.Size, c_defaultSize );
			Repaint();
		}
		
		/// <remarks>
		/// <para>
		/// It is reserved for infrastructure use, and is not intended to be used directly from 
		/// your code.
		/// </para>
		/// </remarks>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		[SysaVo.WinForms.Internal.HiddenAPI]
		public bool ShouldSerializePosition()
		{
			return Properties.IsSet( PropertyIndex.Position );
		}

		/// <summary>
		/// Restores the <b>Position</b> property to its default value
		/// </summary>
		/// <remarks>
		/// <para>
		/// It is reserved for infrastructure use, and is not intended to be used directly from 
		/// your code.
		/// </para>
		/// </remarks>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetPosition()
		{
			m_position = Properties.Reset<Position>( PropertyIndex.Position, 
				c_defaultPosition );
			Repaint();
		}
		
		[ Obfuscation( Exclude = true )]
		private bool ShouldSerializePositionCustom()
		{
			return Properties.IsSet( PropertyIndex.PositionCustom );
		}

		/// <summary>
		/// Resets the PositionCustom property.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetPositionCustom()
		{
			m_positionCustom = Properties.Reset<float>( PropertyIndex.PositionCustom, 
				c_defaultPositionCustom );
			Repaint();
		}
		
		[ Obfuscation( Exclude = true )]
		private bool ShouldSerializeText()
		{
			return Properties.IsSet( PropertyIndex.Text );
		}

		/// <summary>
		/// Resets the Text property.
		/// </summary>
		[ EditorBrowsable( EditorBrowsableState.Never ) ]
		public void ResetText()
		{
			m_text = Properties.Reset<string>( PropertyIndex.Text, 
				c_defaultText );
			Repaint();
		}

		#region StyleSheet loading / saving
		
		/// <summary>
		/// Order must match the PropertyIndex constants, since the manager addresses names by
		/// index.
		/// </summary>
		private static readonly string[] PropertyNames = new string[]
		{
			"Size",
			"Position",
			"PositionCustom",
			"Text",
			"MarkerStyle",
			"Label"
		};


		[ CLSCompliant( false ) ]
		protected override void ResolveNestedProperties( BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty )
		{
			// This object's state is saved at the given level and index before the base class and
			// the label, which use level + 1 with indexes 0 and 1; RestorePropertyManagers reads
			// them back in the same order.
			Properties.SaveState( savedPropertyManagers, level, index );
			base.ResolveNestedProperties( savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty );
			GetPropertyManagerContainers().ResolveNestedProperties( ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty );
		}

		[ CLSCompliant( false ) ]
		protected override void RestorePropertyManagers( BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations )
		{
			// Restore must mirror the save order exactly: own state, then base at index 0, then
			// the label at index 1.
			Properties.RestoreFromState( savedPropertyManagers, level, index );
			base.RestorePropertyManagers( savedPropertyManagers, level + 1, 0, reverseOperations );
			
			GetPropertyManagerContainers().RestorePropertyManagers( ref Properties, savedPropertyManagers, level + 1, 1, reverseOperations );
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();

			GetPropertyManagerContainers().ResetDirty( ref Properties );
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();

			GetPropertyManagerContainers().MakeSetDirty( ref Properties );
		}

		[ CLSCompliant( false ) ]
		protected override void Save( IPersistWriter writer )
		{
			base.Save( writer );

			// Manager state is written first so Load can read it before deciding which properties
			// to read.
			Properties.Save( writer );
			if( Properties.ShouldSerialize( writer, PropertyIndex.Size ) )
				writer.Write( "Size", m_size );
			if( Properties.ShouldSerialize( writer, PropertyIndex.Position ) )
				writer.WriteEnum( "Position", (ulong)m_position, typeof(Position) );
			if( Properties.ShouldSerialize( writer, PropertyIndex.PositionCustom ) )
				writer.Write( "PositionCustom", m_positionCustom );
			if( Properties.ShouldSerialize( writer, PropertyIndex.Text ) )
				writer.Write( "Text", m_text );
			// Style and label are written unconditionally, unlike the four scalar properties,
			// which go through ShouldSerialize.
			writer.WriteObject( "MarkerStyle", m_markerStyle, typeof(MarkerStyle) );
			writer.WriteObject( "Label", m_label, typeof(LabelAttributes) );
		}

		[ CLSCompliant( false ) ]
		protected override void Load( IPersistReader reader )
		{
			base.Load( reader );

			Properties.Load( reader );
			PersistableStyle style = reader.Style;
			// A plain load resets every property absent from the stream to its default, while a
			// style sheet load leaves missing properties as they were.
			bool resetMissing = ( ( style & PersistableStyle.StyleSheet ) == 0 );
			bool defaultValue = false;
			if( Properties.ShouldSerialize( reader, PropertyIndex.Size ) )
			{
				float temp = 0f;
				// The Read result is true only when the value was present; only then is it stored
				// and flagged as set.
				defaultValue = reader.Read( "Size", ref temp );
				if( defaultValue )
					m_size = Properties.Set<float>( temp, PropertyIndex.Size );
			}

			// Reached both when the property was skipped and when it was absent from the stream.
			if( resetMissing && ! defaultValue )
				ResetSize();

			defaultValue = false;
			if( Properties.ShouldSerialize( reader, PropertyIndex.Position ) )
			{
				Position temp = (Position)reader.ReadEnum( "Position", typeof(Position), out defaultValue );
				if( defaultValue )
					m_position = Properties.Set<Position>( temp, PropertyIndex.Position );
			}

			if( resetMissing && ! defaultValue )
				ResetPosition();

			defaultValue = false;
			if( Properties.ShouldSerialize( reader, PropertyIndex.PositionCustom ) )
			{
				float temp = 0f;
				defaultValue = reader.Read( "PositionCustom", ref temp );
				if( defaultValue )
					m_positionCustom = Properties.Set<float>( temp, PropertyIndex.PositionCustom );
			}

			if( resetMissing && ! defaultValue )
				ResetPositionCustom();

			defaultValue = false;
			if( Properties.ShouldSerialize( reader, PropertyIndex.Text ) )
			{
				// A null temp is passed to Set only when Read reports success, so a missing entry
				// never stores null.
				string temp = null;
				defaultValue = reader.Read( "Text", ref temp );
				if( defaultValue )
					m_text = Properties.Set<string>( temp, PropertyIndex.Text );
			}

			if( resetMissing && ! defaultValue )
				ResetText();

			defaultValue = false;
			if( Properties.ShouldSerialize( reader, PropertyIndex.MarkerStyle ) )
			{
				MarkerStyle temp = (MarkerStyle)reader.ReadObject( "MarkerStyle", m_markerStyle, typeof(MarkerStyle), out defaultValue );
				if( defaultValue )
					m_markerStyle = temp;
			}
			
			// Resetting here replaces the field with a default-constructed style value, not
			// s_defaultStyle, and bypasses the property manager.
			if( resetMissing && ! defaultValue )
				m_markerStyle = new MarkerStyle();

			defaultValue = false;
			// The label has no reset branch, so a missing label keeps its current attributes even
			// on a plain load.
			if( Properties.ShouldSerialize( reader, PropertyIndex.Label ) )
			{
				LabelAttributes temp = (LabelAttributes)reader.ReadObject( "Label", m_label, typeof(LabelAttributes), out defaultValue );
				if( defaultValue )
					m_label = temp;
			}
		}

		#endregion StyleSheet loading / saving

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			// A fresh collection is built on every call and holds only the label at index Label.
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection( 1 );

			containers.Add( m_label, PropertyIndex.Label );

			return containers;
		}
		#region Fields

		private const float c_defaultSize = 2.0f;
		private const Position c_defaultPosition = Position.Center;
		private const float c_defaultPositionCustom = 0;
		/// <summary>
		/// The default text is a macro that DisplayedText expands.
		/// </summary>
		private const string c_defaultText = "%v";

		private static MarkerStyle s_defaultStyle = MarkerStyle.Marker10;

		private MarkerStyle m_markerStyle;
		private float m_size;
		private Position m_position;
		private float m_positionCustom;
		private string m_text;

		/// <summary>
		/// The array lists MarkerStyle and Label as special indexes, matching the two properties
		/// that Save writes as objects.
		/// </summary>
		private PropertyManager Properties = new PropertyManager( PropertyNames, new int[] { PropertyIndex.MarkerStyle, PropertyIndex.Label } );
		
		private LabelAttributes m_label;
		#endregion Fields

		#region Private nested types

		private static class PropertyIndex
		{
			public const int Size						= 0;
			public const int Position					= 1;
			public const int PositionCustom				= 2;
			public const int Text						= 3;
			
			public const int MarkerStyle				= 4;
			public const int Label		 				= 5;
		}


		private class MarkerElementContainer : ILabeledElementContainer
		{
			public MarkerElementContainer( Marker marker )
			{
				this.marker = marker;
			}

			#region ILabeledElementContainer Members

			ILabeledElement ILabeledElementContainer.LabeledElement
			{
				get { return marker; }
			}

			float ILabeledElementContainer.HorizontalOffset
			{
				// The marker label is not shifted horizontally.
				get { return 0; }
			}
			#endregion

			private readonly Marker marker;
		}

		#endregion Private nested types
	}
}
