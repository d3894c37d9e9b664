using System;

using System.IO;
using System.Reflection;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms.Design;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

using SysaVo.WinForms.Internal;

using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Tree.Processing;
using DravoTec.WinForms.Gauge.Customization;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Represents a gauge.
	/// </summary>
	[DefaultProperty("Value")]
	public abstract class Gauge: BaseGauge, IIndicator, IElement, IGaugeServiceProviderContainer, IPropertyManagerContainer
	{
		internal const string DesignerAssemblyName = "DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce";

		private static readonly string[] PropertyNames = new string[]
		{
			"Scales",
			"Shadow",
		};
		
		private static class PropertyIndex
		{
			public const int Scales = 0;
			public const int Shadow = 1;
		}

		/// <summary>
		/// Slots are addressed through PropertyIndex; PropertyNames and PropertyIndex must stay in
		/// the same order.
		/// </summary>
		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(Gauge.PropertyNames, new int[1]);

		private const ShadowEffect c_defaultShadow = ShadowEffect.None;
		
		private ScaleCollection m_scales;
		private ShadowRenderer m_shadowProvider;

		private ShadowEffect m_shadow;

		private EventHandler m_mainValueChanged;
		private IndicatorEventHandler m_valueChanged;

		private RangeEventHandler m_rangeEntered;
		private RangeEventHandler m_rangeLeft;

		private DraggableState m_draggableState;
		private IndicatorEventHandler m_draggingStarted;
		private IndicatorEventHandler m_draggingStopped;

		/// <summary>
		/// Initializes a new instance of the <see cref="Gauge"/> class.
		/// </summary>
		protected Gauge()
		{
			this.m_shadow = ShadowEffect.None;
		}

		#region Private Classes
		private class DraggableState
		{
			private System.Windows.Forms.Cursor m_savedCursor;
			private Indicator m_draggedIndicator;
			private IndicatorSubHitTests m_draggedZone = IndicatorSubHitTests.None;
			private bool m_draggingStart;


			public DraggableState(Indicator draggedIndicator, IndicatorSubHitTests draggedZone, System.Windows.Forms.Cursor savedCursor)
			{
				this.m_draggedIndicator = draggedIndicator;
				this.m_draggedZone = draggedZone;
				this.m_savedCursor = savedCursor;
			}

			public Indicator DraggedIndicator
			{
				get { return this.m_draggedIndicator; }
			}

			public IndicatorSubHitTests DraggedZone
			{
				get { return this.m_draggedZone; }
			}

			public System.Windows.Forms.Cursor SavedCursor
			{
				get { return this.m_savedCursor; }
			}


			public bool IsBeingDragged
			{
				get { return this.m_draggingStart; }
			}

			public void StartDragging()
			{
				this.m_draggingStart = true;
			}


		}
		#endregion

		#region Internal template methods

		/// <summary>
		/// Creates a new instance of the <see cref="Scale"/> class dedicated to
		/// the implementation of the <see cref="Gauge"/>.
		/// </summary>
		/// <returns>A new instance of the <see cref="Scale"/> class dedicated to
		/// the implementation of the <see cref="Gauge"/>.</returns>
		internal abstract Scale CreateScale();
		/// <summary>
		/// Creates a new <see cref="ScaleCollection"/> dedicated to the implementation
		/// of the <see cref="Gauge"/>.
		/// </summary>
		/// <returns>A new instance of <see cref="ScaleCollection"/> dedicated to the
		/// implementation of the <see cref="Gauge"/>.</returns>
		internal abstract ScaleCollection CreateScaleCollection();
		/// <summary>
		/// Creates the default <see cref="Indicator"/> fit for this gauge.
		/// </summary>
		/// <returns>A new instance of an <see cref="Indicator"/> that is specified
		/// to be the default <see cref="Indicator"/> fit for this <see cref="Gauge"/>.</returns>
		internal abstract Indicator CreateDefaultIndicator();

		/// <summary>
		/// Both the interface event and MainValueChanged share one delegate field, so a handler
		/// added through either is raised by both paths.
		/// </summary>
		event EventHandler IIndicator.UnderlyingValueChanged
		{
			add {m_mainValueChanged += value;}
			remove {m_mainValueChanged -= value;}
		}
		#endregion

		#region Events
		/// <summary>
		/// Occurs when the <see cref="MainValue"/> set of the gauge has changed.
		/// </summary>
		public event EventHandler MainValueChanged
		{
			add {m_mainValueChanged += value;}
			remove {m_mainValueChanged -= value;}
		}

		/// <summary>
		/// Occurs when the value of any of the <see cref="Indicator"/>s that belong
		/// to the gauge received a new valid value.
		/// </summary>
		public event IndicatorEventHandler ValueChanged
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {m_valueChanged += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {m_valueChanged -= value;}
		}
		
		/// <summary>
		/// Occurs when the current value of a range contained in any of the gauge's <see cref="Scale"/>s 
		/// is correctly entered. This event is fired only for ranges with the <see cref="Range.RangeType"/>
		/// property set to <see cref="RangeType.Interval"/>. A correct entry happens only when the
		/// value changes from a situation where it is outside the range to one where it is inside
		/// the range. In the case the value of the <see cref="MainValue"/> is used to check for this
		/// event, a change from <see cref="Value.NaV"/> to a valid value will also occur the event
		/// to be fired, provided that the value gets to be inside one of the scale's ranges.
		/// </summary>
		public event RangeEventHandler RangeEntered
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {m_rangeEntered += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {m_rangeEntered -= value;}
		}

		/// <summary>
		/// Occurs when the current value of a range contained in any of the gauge's <see cref="Scale"/>s 
		/// is left. This event is fired only for ranges with the <see cref="Range.RangeType"/>
		/// property set to <see cref="RangeType.Interval"/>. A left event happens only when the
		/// value changes from a situation where it is inside the range to one where it is outside 
		/// the range. In the case the value of the <see cref="MainValue"/> is used to check for this
		/// event, a change from a valid value to a <see cref="Value.NaV"/> will also occur the event
		/// to be fired, provided that the value left one of the scale's ranges.
		/// </summary>
		public event RangeEventHandler RangeLeft
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {m_rangeLeft += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {m_rangeLeft -= value;}
		}
		#endregion

		#region Methods Overrides

		/// <summary>
		/// Overridden to ensure proper cleanup for embedded resources used by the <see cref="Gauge" />.
		/// </summary>
		protected override void PartialDispose()
		{
			// The shadow renderer and every indicator hold disposable resources released here,
			// before the base class finishes.
			if( this.m_shadowProvider != null )
			{
				this.m_shadowProvider.Dispose();
			}
			
			foreach( Scale scale in this.GetScales())
			{
				foreach( Indicator indicator in scale.Indicators )
				{
					((IDisposable)indicator).Dispose();
				}
			}

			base.PartialDispose();
		}


		private void BeforeLoad(IPersistReader reader, ref bool stop)
		{
			if( this.m_scales != null )
			{
				// Loading replaces the scale collection wholesale, which includes the main scale,
				// so removal of main objects is allowed only for the length of the load and turned
				// off again in AfterLoad.
				this.m_scales.AllowMainObjectRemoval( true );
			}
		}

		private void AfterLoad(IPersistReader reader)
		{
			if( this.m_scales != null )
			{
				this.m_scales.AllowMainObjectRemoval( false );
			}
		}

		internal override void OnBeforeInvalidatingTree(GraphicalTreeInvalidateArgs e)
		{
			base.OnBeforeInvalidatingTree (e);

			// A null node means the whole tree is being invalidated, and only then is the shadow
			// cache cleared; partial invalidations keep cached shadows.
			if( e.InvalidatedNode == null && this.m_shadowProvider != null )
			{
				this.m_shadowProvider.ClearCache();
			}

			foreach( Scale scale in this.GetScales() )
			{
				// Tickmark sets of both the scale and each of its sections are told, since each
				// section holds its own set.
				scale.Tickmarks.NotifyTickmarkSetThatGaugeInvalidated();
				
				foreach(Section section in scale.Sections)
				{
					section.Tickmarks.NotifyTickmarkSetThatGaugeInvalidated();
				}
			}
		}

		internal override void PreDrawnInitialize()
		{
			base.PreDrawnInitialize ();		

			// ensure the main indicator always exists
			this.GetMainScale();
			Indicator indicator = this.MainIndicator;
		}

		internal ScaleCollection Scales
		{
			get { return this.GetScales(); }
		}
		#endregion
		
		internal ScaleCollection GetScales()
		{
			if (this.m_scales == null)
			{
				this.m_scales = this.CreateScaleCollection();
			}
			return this.m_scales;
		}
		
		/// <summary>
		/// Serves as hook to initialize the gauge when required.
		/// </summary>
		internal override void OnRootNodeCreated()
		{
			base.OnRootNodeCreated();
			
			this.GetBorder().InsideItemsNode.Items.Add(this.GetScales().CollectionNode);
		}

		[Obfuscation(Exclude = true)]
		internal Scale GetScale(int index)
		{
			return this.GetScales().GetScale(index);
		}

		/// <summary>
		/// Returns the main scale of the gauge. This method will return the first
		/// scale in the <see cref="ScaleCollection"/> that has its <see cref="Scale.Main"/> 
		/// property set to <b>true</b>. When no scale is added to the <see cref="ScaleCollection"/>
		/// yet, a new scale will be created and added to it, marked as the main scale
		/// and returned.
		/// </summary>
		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public Scale GetMainScale()
		{
			Scale mainScale = null;

			foreach (Scale s in this.GetScales())
			{
				if (s.Main)
				{
					mainScale = s;
					break;
				}
			}
			if (mainScale == null)
			{
				if( this.GetScales().Count != 0 )
				{
					mainScale = this.GetScale(0);
					mainScale.Main = true;
				}
				else
				{
					mainScale = this.CreateScale();
					mainScale.Main = true;

					// GetScales was called above, so m_scales is not null here.
					this.m_scales.Add(mainScale);
				}
			}

			return mainScale;
		}

		/// <summary>
		/// Denotes whether the main indicator of this gauge was created,
		/// by the user or automatically.
		/// </summary>
		internal bool MainIndicatorCreated
		{
			get {return this.FindMainIndicator() != null;}
		}

		internal Indicator FindMainIndicator()
		{
			foreach (Scale scale in this.GetScales())
			{
				foreach (Indicator ind in scale.Indicators)
				{
					if (ind.Main)
					{
						return ind;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// The main <see cref="Indicator"/> of the gauge. Even if the gauge can contain
		/// any number of <see cref="Indicator"/>s, one indicator is specified to be the main
		/// indicator.
		/// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("Gauge.MainIndicator")]
		[NotifyParentProperty(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Indicator MainIndicator
		{
					
			get
			{
				// When no indicator is marked Main, the first indicator of the first scale that
				// has any is promoted; only an empty gauge gets a new default indicator, placed on
				// the main scale.
				Indicator mainIndicator= FindMainIndicator();

				if (mainIndicator == null)
				{
					// Search for an indicator somewhere in the gauge
					// and declare it main
					Scale mainScale = this.GetMainScale();

					foreach(Scale scale in this.GetScales())
					{
						if ((mainIndicator == null) && (scale.Indicators.Count != 0))
						{
							mainIndicator = scale.Indicators[0];
							mainIndicator.Main = true;
							break;
						}
					}

					if (mainIndicator == null)
					{
						mainIndicator = CreateDefaultIndicator();
						mainIndicator.Main = true;
						mainScale.Indicators.Add(mainIndicator);
					}
				}
				return mainIndicator;
			}
			set
			{
				if( value == null )
				{
					throw new ArgumentNullException();
				}
				
				// The main scale's collection decides which indicator types fit this kind of
				// gauge; a mismatch is rejected before anything is removed.
				if( !this.GetMainScale().Indicators.IsValidType( value.GetType() ) )
				{
					throw new ArgumentException("The type of the indicator is not valid for the type of the gauge.");
				}

				// temporarily allow removal of the previous main indicator
				Indicator prevMain = MainIndicator;
				
				// Removal of the main indicator is normally refused by the collection, so it is
				// unlocked only around this single Remove and locked again at once; leaving it
				// unlocked would let later edits drop the main indicator.
				this.GetMainScale().Indicators.AllowMainObjectRemoval(true);
				this.GetMainScale().Indicators.Remove(prevMain);
				this.GetMainScale().Indicators.AllowMainObjectRemoval(false);
				
				
				// The new indicator may already sit in the main scale; adding it again would put
				// it in the collection twice.
				if( !this.GetMainScale().Indicators.Contains( value ) )
				{
					this.GetMainScale().Indicators.Add(value);
				}
				
				// Main is set last, after the old main indicator has left the collection, so
				// FindMainIndicator never sees two main indicators in the main scale.
				value.Main = true;
			}
		}

		/// <summary>
		/// Returns or sets the <see cref="Value"/> of the <see cref="MainIndicator"/>,
		/// the <see cref="Indicator"/> that is denoted as the main <see cref="Indicator"/> of
		/// the <see cref="Gauge"/>.
		/// </summary>
		[RefreshProperties(RefreshProperties.All)]
		[EldevexCategory(EldevexCategoryType.Data)]	
		[EldevexDescription("Gauge.MainValue")]
		[NotifyParentProperty(true)]
		[EldevexBindable(true)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[TypeConverter(typeof(BindableObjectTypeConverter))]
		[Editor("DravoTec.Designer.Gauge.DataBoundPropertyEditor,"+DesignerAssemblyName, typeof(System.Drawing.Design.UITypeEditor))]
		public object MainValue
		{
			get
			{
				return this.MainIndicator.Value;
			}
			set
			{				
				this.MainIndicator.Value = value;
			}
		}

		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public bool ShouldSerializeMainValue()
		{
			// FindMainIndicator is used instead of MainIndicator so checking serialization never
			// creates an indicator.
			Indicator mainIndicator= this.FindMainIndicator();

			return mainIndicator != null && mainIndicator.ShouldSerializeValue();
		}

		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetMainValue()
		{
			// Same check, so resetting an empty gauge creates nothing.
			Indicator mainIndicator= this.FindMainIndicator();

			if (mainIndicator != null)
			{
				this.MainIndicator.ResetValue();
			}
		}

		/// <summary>
		/// The <see cref="Value"/> of the <see cref="MainIndicator"/>,
		/// the <see cref="Indicator"/> that is denoted as the main <see cref="Indicator"/> of
		/// the <see cref="Gauge"/>. 
		/// </summary>
		[TypeConverter(typeof(BindableObjectTypeConverter))]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[HiddenAPI]
		public object Value
		{
			get
			{
				return MainValue;
			}
			set
			{
				MainValue = value;
			}
		}

		internal void OnValueChanged(IndicatorEventArgs e)
		{
			// MainValueChanged fires only for the main indicator, and before the general
			// ValueChanged event.
			if (e.Indicator.Main && m_mainValueChanged != null)
			{
				m_mainValueChanged(this, EventArgs.Empty);
			}

			if (m_valueChanged != null)
			{
				m_valueChanged(this, e);
			}
		}

		internal void OnRangeEntered(RangeEventArgs e)
		{
			if (m_rangeEntered != null)
			{
				m_rangeEntered(this, e);
			}
		}

		internal void OnRangeLeft(RangeEventArgs e)
		{
			if (m_rangeLeft != null)
			{
				m_rangeLeft(this, e);
			}
		}


		private IHitTestTargetBoundable HitTestIndicatorBoundable(Point pt)
		{
			
			// Several targets can overlap at a point; among those that are indicators the one with
			// the highest ZOrder wins, and on equal ZOrder the first found is kept.
			FoundTargetBoundCollection tmp = this.FindLeaf(pt);
			FoundTargetBound res = null;
				
			foreach (FoundTargetBound ftb in tmp)
			{
				if (ftb.TargetBound.Target is Indicator)
				{
					if (res == null)
					{
						res = ftb;
					}
					else if (res.ZOrder < ftb.ZOrder)
					{
						res = ftb;
					}
				}
			}


			if (res != null)
			{
				return res.TargetBound;
			}

			return null;
		}

		internal ShadowRenderer ShadowProvider
		{
			get
			{
				// A nested gauge shares the shadow renderer of its outer gauge, so shadows across
				// the composite are drawn by one provider.
				if( this.OuterGauge != null && this.OuterGauge is Gauge )
				{
					return ((Gauge)this.OuterGauge).ShadowProvider;
				}

				// The renderer is created lazily and cached; the Shadow setter disposes it so the
				// next read builds one matching the new effect.
				if( this.m_shadow != ShadowEffect.None &&
					this.m_shadowProvider == null )
				{
					switch( this.m_shadow )
					{
						case ShadowEffect.Realistic:
						{
							this.m_shadowProvider = new RealisticShadowRenderer(this);
							break;
						}
						case ShadowEffect.Plain:
						// Any value other than Realistic falls back to the plain renderer.
						default:
						{
							this.m_shadowProvider = new PlainShadowRenderer(this);
							break;
						}
					}
				}

				return this.m_shadowProvider;
			}
		}

		/// <summary>
		/// Returns or sets the shadow effect used for scales and indicators.
		/// The <see cref="ShadowEffect"/> enumerated type specifies if the shadow
		/// should be plain or realistic.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Gauge.Shadow")]
		[NotifyParentProperty(true)]
		[DefaultValue(ShadowEffect.None)]
		public ShadowEffect Shadow
		{
			get
			{
				return this.m_shadow;
			}
			set
			{
				AutoEnum.ValidateShadowEffect(value);
				this.m_shadow = Properties.Set(value, PropertyIndex.Shadow);

				// The cached renderer belongs to the old effect, so it is disposed and cleared
				// before the tree is redrawn.
				if( this.m_shadowProvider != null )
				{				
					this.m_shadowProvider.Dispose();
					this.m_shadowProvider = null;
				}
				
				this.InvalidateTree();
			}
		}
		
		#region IIndicator Members
		/// <summary>
		/// All IIndicator members delegate to the main indicator, which is created on first access
		/// if missing.
		/// </summary>
		private IIndicator GetLinkedValue()
		{
			return this.MainIndicator;
		}

		object IIndicator.DisplayedValue
		{
			get {return GetLinkedValue().DisplayedValue;}
		}

		object IIndicator.Value
		{
			get {return GetLinkedValue().Value;}
			set {GetLinkedValue().Value = value;}
		}

		double IIndicator.NumericalValue
		{
			get {return GetLinkedValue().NumericalValue;}
			set {GetLinkedValue().NumericalValue = value;}
		}

		string IIndicator.FormatValue(object value)
		{
			return GetLinkedValue().FormatValue(value);
		}
		#endregion
		
		private void mainIndicator_ValueChanged(object sender, EventArgs e)
		{
			if( this.m_mainValueChanged != null )
			{
				this.m_mainValueChanged( this, e );
			}
		}

		/// <summary>
		/// Counts indicators across all scales; an empty gauge yields 0.
		/// </summary>
		internal int IndicatorCount
		{
			get
			{
				int count = 0;
				
				foreach( Scale scale in this.GetScales() )
				{
					count += scale.Indicators.Count;
				}

				return count;
			}
		}

		internal Color GetPaletteAlternateColorSection(int index)
		{
			PaletteMappingTarget mapping;

			if ( index < 0 )
			    mapping = PaletteMappingTarget.AlternateSection1;

			// Sections cycle through three alternate palette colors, e.g. index 4 gives 4 % 3 = 1,
			// the second color.
			switch( index % 3 )
			{
				case 0:
					mapping = PaletteMappingTarget.AlternateSection1;
					break;

				case 1:
					mapping = PaletteMappingTarget.AlternateSection2;
					break;

				default:
					mapping = PaletteMappingTarget.AlternateSection3;
					break;
			}

			return this.GetPaletteColor(mapping);
		}

		/// <summary>
		/// Occurs when the dragging action started.
		/// </summary>
		public event IndicatorEventHandler DraggingStarted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {this.m_draggingStarted += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {this.m_draggingStarted -= value;}
		}
		
		/// <summary>
		/// Occurs when the dragging action stopped.
		/// </summary>
		public event IndicatorEventHandler DraggingStopped
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {this.m_draggingStopped += value;}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {this.m_draggingStopped -= value;}
		}
		
		/// <summary>
		/// Moves the indicator to the scale value under the mouse, restricted to the hit zone
		/// given.
		/// </summary>
		private void SetIndicatorValueToCurrentCursorPosition(MouseEventArgs e, Indicator indicator, IndicatorSubHitTests hitZone)
		{
			// get position of the mouse click in the children of the root node
			Scale scale = ((IScaleElement)indicator).ParentScale;

			using (Matrix finalMatrix = new Matrix())
			{
				finalMatrix.Reset();

				System.Collections.Queue pathFromRoot = new Queue();
				// Collects the chain of graphical nodes from the root down to the scale, in order,
				// so their transforms can be combined in the same order they are applied when
				// drawing.
				RootNode.BuildPath(scale.RootNode, pathFromRoot);

				while (pathFromRoot.Count != 0)
				{
					using(Matrix curMatrix = new Matrix())
					{
						curMatrix.Reset();
						GraphicalNode tmp = (GraphicalNode) pathFromRoot.Dequeue();

						tmp.ComputeTransform(curMatrix);
					
						// Append keeps parent-before-child order: each node's transform is applied
						// after those of the nodes above it on the path.
						finalMatrix.Multiply(curMatrix, MatrixOrder.Append);
					}
				}


				using(Matrix baseMatrix = RenderingSystem.CreateInitialTransform())
				{
					// apply initial transform related to the uppermost root node
					finalMatrix.Multiply(baseMatrix, MatrixOrder.Append);
				}

				PointF[] pt = new PointF[1];
				pt[0] = new PointF(e.X, e.Y);

				// invert the matrix to transform the current mouse position
				finalMatrix.Invert();
				finalMatrix.TransformPoints(pt);
                {
                    double value = scale.GetValue(pt[0], hitZone);
                    // The value computed from the position is handed to the indicator as its final
                    // value, so dragging and clicking go through the same setter as a programmatic
                    // value.
                    indicator.SetFinalValue(new NumericalValue(value, indicator.NullValue, false), true);
                }
			}
			// based on the current cursor position, change indicator that was just released
		}

		internal bool AnimationEnabled
		{
			get
			{
				// Animation needs a visible control with a visible parent, runtime mode and a
				// non-empty drawing context.
				return this.Parent != null && this.Parent.Visible && this.Visible && !this.IsDesignMode && (this.RenderingSystem.ContextSize != Size.Empty);
			}
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			// No drag is in progress, so this pass only looks for an indicator under the cursor
			// and arms a drag state for the next mouse down.
			if (m_draggableState == null || !m_draggableState.IsBeingDragged)
			{
				// simulate "MouseMove" by using real mouse position, and not location reported by 'e' (as that one is artificial)

				System.Drawing.Point realCursorPosition = System.Windows.Forms.Control.MousePosition;
				realCursorPosition = this.PointToClient(realCursorPosition);
				Point pt = realCursorPosition;

				IHitTestTargetBoundable boundable = this.HitTestIndicatorBoundable(pt);
				IndicatorSubHitTests hitTest = IndicatorSubHitTests.None;

				// Any previously armed state is dropped and its saved cursor restored before
				// testing again, so leaving an indicator puts the original cursor back.
				if (m_draggableState != null)
				{
					this.Cursor = m_draggableState.SavedCursor;
					m_draggableState = null;
				}


				if (boundable != null && boundable.Target is Indicator)
				{
					Indicator indicator = (Indicator)boundable.Target;

					// Indicators with sub hit zones are draggable only through a zone; a hit
					// elsewhere on them leaves hitTest at None and arms nothing.
					if (indicator.Interaction == IndicatorInteraction.Drag && indicator.SupportSubHitZone)
					{
						// maybe the indicator supports 'hit zones', if so we will compute hit key
						// so that user can see the 'zones' definition
						if (boundable is IndicatorSubHitZone)
						{
							IndicatorSubHitZone subHitZone = (IndicatorSubHitZone)boundable;
							hitTest = subHitZone.ZoneHitType;
						}
						else
						{
							hitTest = IndicatorSubHitTests.None; // use default
						}
					}
					else if (indicator.Interaction == IndicatorInteraction.Drag)
					{
						// no hit zone support
						hitTest = IndicatorSubHitTests.All;
					}
					else 
					{
						hitTest = IndicatorSubHitTests.None;
					}

					// Only drag-enabled hits arm a state; the current cursor is saved so mouse up
					// or leaving the indicator can restore it.
					if (hitTest != IndicatorSubHitTests.None)
					{
						this.m_draggableState = new DraggableState(indicator, hitTest, this.Cursor);
						this.Cursor = indicator.DraggableCursor;
					}
				}
			}
			else if (m_draggableState.IsBeingDragged)
			{
				// the object is being dragged, continue to move towards current cursor position

				this.SetIndicatorValueToCurrentCursorPosition(e, m_draggableState.DraggedIndicator, m_draggableState.DraggedZone);
			}

			base.OnMouseMove (e);
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			// A mouse down only starts a drag when an indicator was armed by a prior mouse move;
			// otherwise the click is left to OnMouseUp.
			if (m_draggableState != null)
			{
				m_draggableState.StartDragging();

				if (this.m_draggingStarted != null)
				{
					m_draggingStarted(this, new IndicatorEventArgs(m_draggableState.DraggedIndicator));
				}
			}

			base.OnMouseDown (e);
		}
		
		protected override void OnMouseUp(MouseEventArgs e)
		{
			// Ending a drag restores the cursor, raises DraggingStopped and clears the state, so
			// the next move hit-tests afresh.
			if (m_draggableState != null && m_draggableState.IsBeingDragged)
			{
				this.Cursor = m_draggableState.SavedCursor;

				if (this.m_draggingStopped != null)
				{
					this.m_draggingStopped(this, new IndicatorEventArgs(m_draggableState.DraggedIndicator));
				}

				m_draggableState = null;
			}
			else if (this.MainIndicator.Interaction == IndicatorInteraction.Click)
			{
				this.SetIndicatorValueToCurrentCursorPosition(e, MainIndicator, IndicatorSubHitTests.All);
			}

			base.OnMouseUp (e);
		}

		private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			this.Properties.SaveState(savedPropertyManagers, level, index);

			// Base state is written one nesting level deeper, at index 0, so each level of the
			// hierarchy has its own slot in the stream.
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			// The set and dirty flags combine this level's properties with those reported by the
			// base.
			isAnyPropertySet = isAnyPropertySet | this.Properties.IsAnySet;

			isAnyPropertyDirty = isAnyPropertyDirty | this.Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			this.Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			this.Properties.MakeSetDirty();
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			bool cancel = false;

			if (cancel)
			{
				return;
			}
			this.Properties.Save(writer);
			// Scales are always written; only Shadow depends on ShouldSerialize.
			writer.WriteCollection("Scales", this.m_scales, null, null);

			if (this.Properties.ShouldSerialize(writer, PropertyIndex.Shadow))
			{
				writer.WriteEnum("Shadow", (ulong)(int)this.m_shadow, typeof(ShadowEffect));
			}
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool cancel = false;
			this.BeforeLoad(reader, ref cancel);

			if (cancel)
			{
				return;
			}
			this.Properties.Load(reader);
			// True only when the Secondary style bit is clear; in that case a property missing
			// from the stream is reset to its default rather than kept.
			bool property = (reader.Style & PersistableStyle.Secondary) == PersistableStyle.Default;
			bool propertyWasLoaded = false;

			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Scales))
			{
				ScaleCollection scales = (ScaleCollection)reader.ReadCollection("Scales", this.m_scales, null, null, out propertyWasLoaded);
				if (propertyWasLoaded)
				{
					this.m_scales = scales;
				}
			}
			// With no Scales entry in a default-style stream, the collection is dropped; GetScales
			// rebuilds an empty one on next use and GetMainScale then adds a fresh main scale.
			if (property && !propertyWasLoaded)
			{
				this.m_scales = null;
			}

			propertyWasLoaded = false;
			if (this.Properties.ShouldSerialize(reader, PropertyIndex.Shadow))
			{
				ShadowEffect shadow = (ShadowEffect)(int)reader.ReadEnum("Shadow", typeof(ShadowEffect), out propertyWasLoaded);
				if (propertyWasLoaded)
				{
					// Going through Properties.Set marks Shadow as explicitly set, so
					// ShouldSerializeShadow and a later Save will write it back.
					this.m_shadow = this.Properties.Set(shadow, PropertyIndex.Shadow);
				}
			}
			if (property && !propertyWasLoaded)
			{
				this.ResetShadow();
			}
			this.AfterLoad(reader);
		}

		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeShadow()
		{
			return this.Properties.IsSet(PropertyIndex.Shadow);
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetShadow()
		{
			this.m_shadow = this.Properties.Reset(PropertyIndex.Shadow, c_defaultShadow);
		}
	}

	/// <summary>
	/// Represents a linear gauge that has horizontal or vertical orientation.
	/// </summary>
	[LicenseProvider(typeof(RegistryLicenseProvider))]
	public abstract class LinearGauge: Gauge
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="LinearGauge"/> class.
		/// </summary>
		protected LinearGauge()
		{
		}

		internal override Scale CreateScale()
		{
			return new LinearScale();
		}

		internal override ScaleCollection CreateScaleCollection()
		{
			return new LinearScaleCollection(this);
		}

		/// <summary>
		/// Gets a <see cref="LinearBorder"/> object that represents the border of the gauge.
		/// The border holds a shape and bi-dimensional space information that the 
		/// gauge represents. 
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		public LinearBorder Border
		{
			get {return (LinearBorder) GetBorder();}
		}


		/// <summary>
		/// Gets the collection of <see cref="LinearScale"/> objects contained by
		/// the gauge.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[EldevexDescription("LinearGauge.Scales")]
		public LinearScaleCollection Scales
		{
			get{return (LinearScaleCollection)GetScales();}
		}


		/// <summary>
		/// Returns the first scale of the scales collection of a linear gauge. If there are
		/// no scales, this method will create one and add it to the gauge scales.
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[EldevexDescription("LinearGauge.MainScale")]
		[EldevexCategory(EldevexCategoryType.Behavior)]
		public LinearScale MainScale
		{
			get{return (LinearScale) GetMainScale();}
		}
	}

	/// <summary>
	/// Represents a vertical gauge that can contain <see cref="LinearScale"/> objects.
	/// </summary>
	[LicenseProvider(typeof(RegistryLicenseProvider))]
	[GaugeToolboxBitmap(typeof(VerticalGauge))]
	[ToolboxItem(typeof(GaugeWinToolboxItem))]
	public class VerticalGauge: LinearGauge, IPropertyManagerContainer
	{
		private static readonly string[] PropertyNames = new string[]
		{
		};
		
		private SysaVo.WinForms.Internal.PropertyManager Properties = new SysaVo.WinForms.Internal.PropertyManager(VerticalGauge.PropertyNames, new int[0]);

		/// <summary>
		/// Initializes a new instance of the <see cref="VerticalGauge"/> class.
		/// </summary>
		public VerticalGauge()
		{

		}

		/// <summary>
		/// Overridden and set to return a Size representing the default size of a vertical gauge.
		/// </summary>
		protected override Size DefaultSizeInPixels
		{
			get
			{
				// Default size of a vertical gauge, 70 pixels wide by 280 high, a 1:4 ratio.
				return new Size(70, 280);
			}
		}

		internal override Indicator CreateDefaultIndicator()
		{
			// A filler is the indicator a vertical gauge gets when none is supplied.
			return new Filler();
		}


		private void AfterSave(IPersistWriter writer)
		{
			// The property managers saved before writing are read back from the start of the
			// stream, which returns the set and dirty flags to how they were before serialization.
			m_lastSavedPropertyManager.Position = 0L;
			RestorePropertyManagers(new BinaryReader(m_lastSavedPropertyManager), 0, 0, false);
			PostSerialize();
		}
		
		private void AfterLoad(IPersistReader reader)
		{
			PostSerialize();
		}

		private SysaVo.WinForms.Internal.PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This type declares no properties of its own, so its manager stores an empty state;
			// the set and dirty flags come from the base levels.
			this.Properties.SaveState(savedPropertyManagers, level, index);
			
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			isAnyPropertySet = isAnyPropertySet | this.Properties.IsAnySet;

			isAnyPropertyDirty = isAnyPropertyDirty | this.Properties.IsAnyDirty;
		}
		
		void IPropertyManagerContainer.ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			this.ResolveNestedProperties(savedPropertyManagers, level, index, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);
		}


		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.Properties.RestoreFromState(savedPropertyManagers, level, index);
			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}
		
		void IPropertyManagerContainer.RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			this.RestorePropertyManagers(savedPropertyManagers, level, index, reverseOperations);
		}


		protected override void ResetDirty()
		{
			base.ResetDirty();
			this.Properties.ResetDirty();
		}

		void IPropertyManagerContainer.ResetDirty()
		{
			this.ResetDirty();
		}


		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			this.Properties.MakeSetDirty();
		}

		void IPropertyManagerContainer.MakeSetDirty()
		{
			this.MakeSetDirty();
		}

		
		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			bool cancel = false;

			if (cancel)
			{
				return;
			}
			this.Properties.Save(writer);
			this.AfterSave(writer);
		}
		
		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool cancel = false;


			if (cancel)
			{
				return;
			}
			this.Properties.Load(reader);
			this.AfterLoad(reader);
		}
	}
}
