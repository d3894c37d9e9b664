using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

using SysaVo.WinForms.Internal;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;

using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.Designer.Services;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Internal;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Tree.Processing;

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Common base of every gauge control (<see cref="Gauge"/> and <see cref="DigitalPanel"/>). It owns
	/// the licence, the rendering system, the drawing layers and the graphical tree, the titles, images and
	/// inner gauges, and the persistence of the settings shared by all gauges.
	/// </summary>
	/// <remarks>
	/// The graphical tree is built on first use only: a gauge that is wrapped by an
	/// <see cref="InnerBaseGauge"/> must still have a root node without a parent when the wrapper takes it.
	/// </remarks>
	[ToolboxItem(false)]
	[TypeConverter(typeof(BaseGaugeTypeConverter))]
	public abstract partial class BaseGauge : Control, IHitTestTarget, IElement, IGaugeServiceProviderContainer, IPersistable, IPropertyManagerContainer, IHasAntialiasing
	{
		#region Property manager

		/// <summary>
		/// Order must match the PropertyIndex constants, which index into this array.
		/// </summary>
		private static readonly string[] PropertyNames = new string[] { "Titles", "Images", "InnerGauges", "Font", "Palette", "Antialiasing" };

		private static class PropertyIndex
		{
			public const int Titles = 0;
			public const int Images = 1;
			public const int InnerGauges = 2;
			public const int Font = 3;
			public const int Palette = 4;
			public const int Antialiasing = 5;
		}

		/// <summary>
		/// The second array lists the collections, which are written on every save and so are always read.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { PropertyIndex.Titles, PropertyIndex.Images, PropertyIndex.InnerGauges });

		private const AntialiasingModes c_defaultAntialiasing = AntialiasingModes.All;

		#endregion

		#region Private fields

		private readonly EldevexLicense m_license;

		private GaugeLayers m_layers;
		private Border m_border;
		private GraphicalNode m_rootNode;
		private GraphicalTree m_tree;

		private WinFormsRenderingContext m_renderingContext;
		/// <summary>
		/// The context a stand-alone gauge draws into: the control, or a bitmap while exporting an image.
		/// </summary>
		private IRenderingContext m_activeContext;
		private ContextRenderingSystem m_renderingSystem;

		private TitleCollection m_titles;
		private ImageCollection m_images;
		private InnerGaugeCollection m_innerGauges;
		private InnerBaseGauge m_relatedInnerGauge;

		private BindingManager m_bindingManager;
		private DelayedReferenceCollection m_beforeDataBinding;

		private GaugeFont m_font;
		private Palette m_palette;
		private AntialiasingModes m_antialiasing;
		private CultureInfo m_culture;

		private GetTipEventHandler m_getTip;
		private string m_toolTip;

		private bool m_loading;
		private bool m_disposed;

		/// <summary>
		/// State of all property managers taken by <see cref="Save"/> before anything is written. The most
		/// derived gauge reads it back when its own save is done, so the set and dirty flags end as they were
		/// before serialization.
		/// </summary>
		protected MemoryStream m_lastSavedPropertyManager;

		#endregion

		#region Constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="BaseGauge"/> class.
		/// </summary>
		protected BaseGauge()
		{
			// The licence comes first: the rendering contexts reserve room for the licence notice from it.
			m_license = ObtainLicense();

			SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer
				| ControlStyles.ResizeRedraw | ControlStyles.SupportsTransparentBackColor, true);

			m_palette = Palette.Default;
			m_antialiasing = c_defaultAntialiasing;

			// Layers must exist before the border, whose constructor registers its own layers.
			CreateLayers();
			m_border = CreateBorder();

			m_titles = new TitleCollection(this);
			m_images = new ImageCollection(this);
			m_innerGauges = new InnerGaugeCollection(this);

			m_bindingManager = new BindingManager(this);
			m_beforeDataBinding = new DelayedReferenceCollection();
		}

		/// <summary>
		/// Asks the licence provider named by the gauge's <see cref="LicenseProviderAttribute"/>. When it
		/// refuses, the gauge is still created: the provider's licence object is kept with its error flags,
		/// and <see cref="LicenseInfoRenderer"/> draws the licence message in place of the gauge.
		/// </summary>
		private EldevexLicense ObtainLicense()
		{
			try
			{
				return (EldevexLicense)LicenseManager.Validate(GetType(), this);
			}
			catch (LicenseException)
			{
				return EldevexLicenseProvider.GetLicense(new RegistryLicenseProvider(), GetType());
			}
		}

		private void CreateLayers()
		{
			m_layers = new GaugeLayers();
			// Changes to the layer order repaint this gauge.
			m_layers.LayerElements.RelatedGauge = this;
		}

		#endregion

		#region Template methods

		/// <summary>
		/// Gets the size, in pixels, a new gauge of this kind gets.
		/// </summary>
		protected abstract Size DefaultSizeInPixels { get; }

		/// <summary>
		/// Creates the border of the gauge. Linear gauges and the digital panel use a <see cref="LinearBorder"/>.
		/// </summary>
		protected internal virtual Border CreateBorder()
		{
			return new LinearBorder(this);
		}

		/// <summary>
		/// Creates the factory of the rendering system that maps user units to pixels for this gauge.
		/// </summary>
		internal virtual IRenderingSystemFactory CreateRenderingSystemFactory()
		{
			return new LinearRenderingSystemFactory(GetBorder());
		}

		/// <summary>
		/// Called once the root node exists and holds the border, so derived gauges can hang their own nodes.
		/// </summary>
		internal virtual void OnRootNodeCreated()
		{
			Border border = GetBorder();
			border.InsideItemsNode.Items.Add(m_images.CollectionNode);
			border.InsideItemsNode.Items.Add(m_titles.CollectionNode);
			border.InsideItemsNode.Items.Add(m_innerGauges.CollectionNode);
		}

		/// <summary>
		/// Called before each drawing, before the tree is updated.
		/// </summary>
		internal virtual void PreDrawnInitialize()
		{
		}

		/// <summary>
		/// Called by the graphical tree before it invalidates a node, or the whole tree when the node is null.
		/// </summary>
		internal virtual void OnBeforeInvalidatingTree(GraphicalTreeInvalidateArgs e)
		{
		}

		/// <summary>
		/// Called by <see cref="Reset"/> once the border, the layers and the collections of this class are new,
		/// so derived gauges rebuild their own parts the way their constructor does.
		/// </summary>
		protected virtual void OnReset()
		{
		}

		/// <summary>
		/// Releases the resources of the gauge. Derived gauges release theirs and then call the base.
		/// </summary>
		protected virtual void PartialDispose()
		{
			foreach (InnerBaseGauge innerGauge in m_innerGauges)
			{
				innerGauge.GetInnerGauge().Dispose();
			}

			DisposeTree();

			if (m_renderingSystem != null)
			{
				m_renderingSystem.Dispose();
				m_renderingSystem = null;
			}
			if (m_renderingContext != null)
			{
				m_renderingContext.Dispose();
				m_renderingContext = null;
				m_activeContext = null;
			}
			if (m_font != null)
			{
				m_font.Dispose();
				m_font = null;
			}
			if (m_lastSavedPropertyManager != null)
			{
				m_lastSavedPropertyManager.Dispose();
				m_lastSavedPropertyManager = null;
			}
		}

		#endregion

		#region Control overrides

		/// <summary>
		/// The default size of a control is the gauge's default size in pixels.
		/// </summary>
		protected override Size DefaultSize
		{
			get { return DefaultSizeInPixels; }
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && !m_disposed)
			{
				m_disposed = true;
				PartialDispose();
			}
			base.Dispose(disposing);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			IGraphicsEx g = new GraphicsEx(e.Graphics, false);
			try
			{
				Draw(g);
			}
			finally
			{
				g.Dispose();
			}
			base.OnPaint(e);
		}

		protected override void OnBackColorChanged(EventArgs e)
		{
			base.OnBackColorChanged(e);
			InvalidateTree();
		}

		#endregion

		#region Drawing

		/// <summary>
		/// Draws the gauge on <paramref name="g"/>, whose origin is the top left corner of the rendering context.
		/// While the licence reports an error or local nagging, the licence overlay is drawn instead.
		/// </summary>
		internal void Draw(IGraphicsEx g)
		{
			ContextRenderingSystem renderingSystem = RenderingSystem;

			if (renderingSystem.RenderingContext.HandleBackgroundDrawing)
			{
				using (Brush brush = new SolidBrush(BackColor))
				{
					Size actualSize = renderingSystem.RenderingContext.ActualSize;
					g.PaintRectangle(brush, null, 0, 0, actualSize.Width, actualSize.Height);
				}
			}

			LicenseInfoRenderer licenseInfo = new LicenseInfoRenderer(this);
			if (licenseInfo.ContinuationStatus == LicenseContinuationStatus.StopDrawing)
			{
				licenseInfo.Render(g);
				return;
			}

			// A context without area has nothing to draw into.
			if (renderingSystem.IsContextSizeEmpty)
			{
				return;
			}

			// Inner gauges are drawn within this gauge's tree, so they are prepared here too.
			PreDrawnInitialize();
			foreach (InnerBaseGauge innerGauge in m_innerGauges)
			{
				innerGauge.GetInnerGauge().PreDrawnInitialize();
			}

			GraphicalTree tree = Tree;
			object state = g.Save();
			tree.Update(g);
			tree.Draw(g);
			g.Restore(state);
		}

		/// <summary>
		/// Invalidates the whole graphical tree, so the gauge is rebuilt and repainted. An inner gauge has no
		/// tree of its own and invalidates its outer gauge.
		/// </summary>
		internal void InvalidateTree()
		{
			BaseGauge outerGauge = OuterGauge;
			if (outerGauge != null)
			{
				outerGauge.InvalidateTree();
				return;
			}

			if (m_tree != null)
			{
				m_tree.Invalidate(null);
			}
			else
			{
				Invalidate();
			}
		}

		/// <summary>
		/// Finds the leaves under a point given in client coordinates.
		/// </summary>
		internal FoundTargetBoundCollection FindLeaf(Point point)
		{
			return Tree.FindLeaf(point);
		}

		/// <summary>
		/// Returns the targets under a point given in client coordinates. The gauge itself lies at the
		/// bottom of the stack, so the stack is never empty.
		/// </summary>
		public HitTestTargetStack HitTest(Point point)
		{
			return FindLeaf(point).CreateStack(this);
		}

		/// <summary>
		/// Raises the <see cref="GetTip"/> event.
		/// </summary>
		protected internal virtual void OnGetTip(GetTipEventArgs e)
		{
			if (m_getTip != null)
			{
				m_getTip(this, e);
			}
		}

		/// <summary>
		/// Occurs when a tool tip is about to be shown for the part of the gauge under the mouse.
		/// </summary>
		public event GetTipEventHandler GetTip
		{
			add { m_getTip += value; }
			remove { m_getTip -= value; }
		}

		#endregion

		#region Graphical tree

		/// <summary>
		/// Gets the root node of the gauge. It is created on first access and holds the border.
		/// </summary>
		internal GraphicalNode RootNode
		{
			get
			{
				if (m_rootNode == null)
				{
					m_rootNode = new GraphicalNode();
					m_rootNode.Items.Add(GetBorder().RootNode);
					OnRootNodeCreated();
				}
				return m_rootNode;
			}
		}

		/// <summary>
		/// The tree that draws the gauge as a stand-alone control. Creating it attaches the root node.
		/// </summary>
		private GraphicalTree Tree
		{
			get
			{
				if (m_tree == null)
				{
					m_tree = new GraphicalTree(RenderingSystem, RootNode, Layers);
					m_tree.BeforeInvalidate += new GraphicalTreeInvalidateHandler(tree_BeforeInvalidate);
				}
				return m_tree;
			}
		}

		private void tree_BeforeInvalidate(object sender, GraphicalTreeInvalidateArgs e)
		{
			OnBeforeInvalidatingTree(e);
		}

		private void DisposeTree()
		{
			if (m_tree != null)
			{
				m_tree.BeforeInvalidate -= new GraphicalTreeInvalidateHandler(tree_BeforeInvalidate);
				m_tree.Dispose();
				m_tree = null;
			}
		}

		/// <summary>
		/// Gets the drawing layers of the gauge.
		/// </summary>
		internal GaugeLayers Layers
		{
			get { return m_layers; }
		}

		/// <summary>
		/// Gets the image cache. An inner gauge shares the cache of its outer gauge.
		/// </summary>
		internal LocalImageCache Cache
		{
			get
			{
				BaseGauge outerGauge = OuterGauge;
				if (outerGauge != null)
				{
					return outerGauge.Cache;
				}
				return Tree.Cache;
			}
		}

		/// <summary>
		/// Gets the rendering system, which follows the size of this control.
		/// </summary>
		internal ContextRenderingSystem RenderingSystem
		{
			get
			{
				if (m_renderingSystem == null)
				{
					m_renderingContext = new WinFormsRenderingContext(this, m_license);
					m_activeContext = m_renderingContext;
					m_renderingSystem = new ContextRenderingSystem(CreateRenderingSystemFactory(), m_renderingContext, m_license, this);
				}

				// An inner gauge is sized within its outer gauge, so it follows the outer gauge's context
				// and its transforms are rebuilt when that context changes size.
				BaseGauge outerGauge = OuterGauge;
				IRenderingContext context = outerGauge != null ? outerGauge.RenderingSystem.RenderingContext : m_activeContext;
				if (m_renderingSystem.RenderingContext != context)
				{
					m_renderingSystem.RenderingContext = context;
				}
				return m_renderingSystem;
			}
		}

		/// <summary>
		/// Gets the border of the gauge.
		/// </summary>
		internal Border GetBorder()
		{
			return m_border;
		}

		#endregion

		#region Licence

		/// <summary>
		/// Gets the licence the gauge was created with.
		/// </summary>
		internal EldevexLicense License
		{
			get { return m_license; }
		}

		#endregion

		#region Inner gauges

		/// <summary>
		/// Gets the wrapper that embeds this gauge in another gauge, or null for a stand-alone gauge.
		/// </summary>
		internal InnerBaseGauge RelatedInnerGauge
		{
			get { return m_relatedInnerGauge; }
			set { m_relatedInnerGauge = value; }
		}

		/// <summary>
		/// Gets the gauge that holds this gauge as an inner gauge, or null for a stand-alone gauge.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public BaseGauge OuterGauge
		{
			get { return m_relatedInnerGauge != null ? m_relatedInnerGauge.RelatedGauge : null; }
		}

		/// <summary>
		/// Gets the gauges embedded in this gauge.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public InnerGaugeCollection InnerGauges
		{
			get { return m_innerGauges; }
		}

		#endregion

		#region Public properties

		/// <summary>
		/// Gets the titles of the gauge.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public TitleCollection Titles
		{
			get { return m_titles; }
		}

		/// <summary>
		/// Gets the images of the gauge.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public ImageCollection Images
		{
			get { return m_images; }
		}

		/// <summary>
		/// Gets or sets the font that titles and labels use unless they have their own.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Appearance)]
		public new GaugeFont Font
		{
			get { return m_font != null ? m_font : GaugeFont.DefaultFont; }
			set
			{
				m_font = Properties.Set(value, PropertyIndex.Font);
				InvalidateTree();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeFont()
		{
			return Properties.IsSet(PropertyIndex.Font);
		}

		/// <summary>
		/// Resets <see cref="Font"/> to the default font.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public new void ResetFont()
		{
			m_font = Properties.Reset<GaugeFont>(PropertyIndex.Font, null);
			InvalidateTree();
		}

		/// <summary>
		/// Gets or sets the palette that gives the colours of elements without a colour of their own.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Appearance)]
		public Palette Palette
		{
			get { return m_palette; }
			set
			{
				m_palette = Properties.Set(value, PropertyIndex.Palette);
				InvalidateTree();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializePalette()
		{
			return Properties.IsSet(PropertyIndex.Palette);
		}

		/// <summary>
		/// Resets <see cref="Palette"/> to the default palette.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetPalette()
		{
			m_palette = Properties.Reset(PropertyIndex.Palette, Palette.Default);
			InvalidateTree();
		}

		/// <summary>
		/// Gets or sets whether graphics and text of the gauge are antialiased.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[DefaultValue(c_defaultAntialiasing)]
		public AntialiasingModes Antialiasing
		{
			get { return m_antialiasing; }
			set
			{
				m_antialiasing = Properties.Set(value, PropertyIndex.Antialiasing);
				InvalidateTree();
			}
		}

		[System.Reflection.Obfuscation(Exclude = true)]
		private bool ShouldSerializeAntialiasing()
		{
			return Properties.IsSet(PropertyIndex.Antialiasing);
		}

		/// <summary>
		/// Resets <see cref="Antialiasing"/> to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetAntialiasing()
		{
			m_antialiasing = Properties.Reset(PropertyIndex.Antialiasing, c_defaultAntialiasing);
			InvalidateTree();
		}

		/// <summary>
		/// Gets or sets the culture used to format values. Null means the current culture of the thread;
		/// neutral cultures are refused.
		/// </summary>
		[EldevexCategory(EldevexCategoryType.Behavior)]
		[DefaultValue(null)]
		public CultureInfo Culture
		{
			get { return m_culture != null ? m_culture : CultureInfo.CurrentCulture; }
			set
			{
				GaugeUtils.ValidateInputCulture(value);
				m_culture = value;
				InvalidateTree();
			}
		}

		#endregion

		#region Internal properties and methods

		/// <summary>
		/// Gets the kind of the gauge, as used to pick style data.
		/// </summary>
		internal GaugeType GaugeType
		{
			get
			{
				if (this is RadialGauge)
					return GaugeType.RadialGauge;
				if (this is HorizontalGauge)
					return GaugeType.HorizontalGauge;
				if (this is VerticalGauge)
					return GaugeType.VerticalGauge;
				if (this is DigitalPanel)
					return GaugeType.DigitalPanel;
				return GaugeType.NotSet;
			}
		}

		/// <summary>
		/// True while the gauge, or the outer gauge of an inner gauge, is hosted by a designer.
		/// </summary>
		internal bool IsDesignMode
		{
			get
			{
				BaseGauge outerGauge = OuterGauge;
				if (outerGauge != null)
				{
					return outerGauge.IsDesignMode;
				}
				return DesignMode;
			}
		}

		/// <summary>
		/// Gets the colour the palette of the gauge maps to <paramref name="target"/>.
		/// </summary>
		internal Color GetPaletteColor(PaletteMappingTarget target)
		{
			return ResourceLibrary.Current.GetPalette(m_palette).GetColor(target);
		}

		internal BindingManager BindingManager
		{
			get { return m_bindingManager; }
		}

		/// <summary>
		/// Gets the platform side of data binding. Only the empty adapter exists, which holds no bindings.
		/// </summary>
		internal IPlatformBindingAdapter BindingAdapter
		{
			get { return EmptyPlatformBindingAdapter.Empty; }
		}

		/// <summary>
		/// Gets the references to bindable properties kept for binding to data.
		/// </summary>
		internal DelayedReferenceCollection BeforeDataBinding
		{
			get { return m_beforeDataBinding; }
		}

		/// <summary>
		/// Restores the gauge to its initial state: new border, layers, titles, images and inner gauges, and
		/// default values for the settings of this class. Derived gauges rebuild their parts in
		/// <see cref="OnReset"/>.
		/// </summary>
		public void Reset()
		{
			DisposeTree();
			m_rootNode = null;

			CreateLayers();
			m_border = CreateBorder();
			if (m_renderingSystem != null)
			{
				m_renderingSystem.Dispose();
				m_renderingSystem = null;
				m_renderingContext.Dispose();
				m_renderingContext = null;
				m_activeContext = null;
			}

			m_titles = new TitleCollection(this);
			m_images = new ImageCollection(this);
			m_innerGauges = new InnerGaugeCollection(this);
			m_beforeDataBinding = new DelayedReferenceCollection();

			m_font = Properties.Reset<GaugeFont>(PropertyIndex.Font, null);
			m_palette = Properties.Reset(PropertyIndex.Palette, Palette.Default);
			m_antialiasing = Properties.Reset(PropertyIndex.Antialiasing, c_defaultAntialiasing);
			m_culture = null;

			OnReset();
			InvalidateTree();
		}

		#endregion

		#region IHitTestTarget, IElement, IGaugeServiceProviderContainer

		string IHitTestTarget.ToolTip
		{
			get { return m_toolTip == null ? string.Empty : m_toolTip; }
			set { m_toolTip = value; }
		}

		string IHitTestTarget.DisplayedToolTip
		{
			get { return GaugeUtils.DisplayedToolTip(this); }
		}

		BaseGauge IElement.RelatedGauge
		{
			get { return this; }
		}

		void IElement.InvalidateGauge()
		{
			InvalidateTree();
		}

		object IGaugeServiceProviderContainer.GetProvider()
		{
			return new GaugeServiceProvider(this);
		}

		#endregion
	}
}
