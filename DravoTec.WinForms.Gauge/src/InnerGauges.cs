/*
 * Lets one gauge be drawn inside another as an annotation, with one wrapper class per concrete
 * gauge type. InnerBaseGauge owns the wrapped gauge and links it back to itself. On each tree
 * update it hangs the wrapped gauge's root node under its own root. It can also copy the outer
 * gauge's indicator value into the wrapped one. InnerBaseLinearGauge and InnerRadialGauge add a
 * size. Every level saves and restores its property-manager state before recursing into its base
 * with level + 1, and persists its own fields after base.Save or base.Load. InnerGaugeCollection
 * guards inserts and syncs the linked value once a wrapper is attached.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Primitives;
using PropertyManager = SysaVo.WinForms.Internal.PropertyManager;
using DravoTec.WinForms.Gauge.Internal;
using DravoTec.WinForms.Gauge.Designer;

#pragma warning disable 1591
#pragma warning disable 1572
#pragma warning disable 1573

namespace DravoTec.WinForms.Gauge
{
	/// <summary>
	/// Base wrapper: holds exactly one BaseGauge for its whole life, checked in the constructor,
	/// and adds the link-to-main-value option plus the persistence and property-manager plumbing
	/// shared by the concrete wrappers.
	/// </summary>
	[ToolboxItem(false)]
	[TypeConverter(typeof(DravoTec.WinForms.Gauge.Designer.InstanceDescriptorElementTypeConverter))]
	[Editor("DravoTec.Designer.Gauge.InnerBaseGaugeEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
	public abstract class InnerBaseGauge : Annotation, IDisposable, ISupportInitialize, IPropertyManagerContainer
	{
		/// <summary>
		/// Slot numbers used with Properties; each must match the position of the same name in
		/// PropertyNames.
		/// </summary>
		private static class PropertyIndex
		{
			public const int LinkToMainValue = 0;
			public const int InnerGauge = 1;
		}

		private const bool c_defaultLinkToMainValue = false;

		private static readonly string[] PropertyNames = new string[] { "LinkToMainValue", "InnerGauge" };

		#region Private fields
		/// <summary>
		/// Tracks per-property state for this level; index 1 (InnerGauge) is the slot that
		/// GetPropertyManagerContainers registers the wrapped gauge under.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { 1 });
		private BaseGauge m_innerGauge;
		private bool m_linkToMainValue;
		/// <summary>
		/// Set at the end of Dispose so that a repeated call returns at once.
		/// </summary>
		private bool m_dispose;

		private System.ComponentModel.ISite m_site;

		#endregion

		#region Constructor
		/// <summary>
		/// Initializes a new instance of the InnerBaseGauge class.
		/// </summary>
		/// <param name="innerGauge">Gauge which will become a nested control.</param>
		protected InnerBaseGauge(BaseGauge innerGauge)
		{
			if (innerGauge == null)
			{
				throw new ArgumentNullException("innerGauge");
			}
			// A gauge can belong to one wrapper only; RelatedInnerGauge is the back-link set just
			// below.
			if (innerGauge.RelatedInnerGauge != null)
			{
				throw new ArgumentException(
					"The gauge is already associated with an inner layout.", "innerGauge");
			}
			// A gauge whose root node already has a parent is in another tree, and rootNode_Update
			// would add that same node under this wrapper's root as well.
			if (innerGauge.RootNode.Parent != null)
			{
				throw new ArgumentException("The gauge has been already used as a stand-alone control. This feature is not currently supported.",
					"innerGauge");
			}
			// Two-way link: the wrapper keeps the gauge, and the gauge points back to its wrapper
			// through RelatedInnerGauge.
			m_innerGauge = innerGauge;
			m_innerGauge.RelatedInnerGauge = this;
			m_linkToMainValue = c_defaultLinkToMainValue;
			this.RootNode.StartNewTree = true;

			innerGauge.Layers.RelatedGuage = this;
		}
		#endregion

		internal override GaugeInnerElement InnerElementType
		{
			get
			{
				return GaugeInnerElement.InnerGauge;
			}
		}

		internal override ProcessingPass GetBehindIndicatorProcessingPass()
		{
			return ProcessingPass.AboveTickmarks;
		}

		#region Internal methods

		/// <summary>
		/// Rebuilds the child list on every update: clearing first keeps the inner root from being
		/// added twice across repeated updates. When not visible, the root stays empty and the base
		/// update is skipped.
		/// </summary>
		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			this.RootNode.Items.Clear();
			if (!Visible)
			{
				return;
			}

			// The wrapped gauge's own tree becomes the single child, so it renders inside the
			// outer gauge.
			GraphicalNode node = GetInnerGauge().RootNode;
			this.RootNode.Items.Add(node);

			base.rootNode_Update(sender, e);
		}

		#endregion

		#region ISupportInitialize Members

		void ISupportInitialize.BeginInit()
		{
		}
		void ISupportInitialize.EndInit()
		{
		}
		#endregion

		#region Public properties
		[DefaultValue(false)]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Layout)]
		public bool LinkToMainValue
		{
			get
			{
				return m_linkToMainValue;
			}
			set
			{
				// Turning the link on copies the outer value at once, through UpdateLinkedValue.
				m_linkToMainValue = Properties.Set<bool>(value, PropertyIndex.LinkToMainValue);
				UpdateLinkedValue();
				UpdateBoundValue();

				InvalidateGauge();
			}
		}

		private void Repaint()
		{
			InvalidateGauge();
		}

		/// <summary>
		/// Copies the outer gauge's indicator value into the wrapped gauge only when a related
		/// gauge exists and linking is on. Either side that is a Gauge must report
		/// MainIndicatorCreated; other BaseGauge types count as ready. Both gauges must implement
		/// IIndicator, or the casts throw InvalidCastException.
		/// </summary>
		internal void UpdateLinkedValue()
		{
			if ((RelatedGauge != null) && (LinkToMainValue))
			{
				bool isIndicatorCreated = true;

				if (RelatedGauge is Gauge)
				{
					Gauge relatedGauge = (Gauge)RelatedGauge;
					isIndicatorCreated = relatedGauge.MainIndicatorCreated;
				}

				// Checked only if the outer side is ready, because the && stops on a false
				// isIndicatorCreated.
				if (isIndicatorCreated && (GetInnerGauge() is Gauge))
				{
					Gauge innerGauge = (Gauge)GetInnerGauge();
					isIndicatorCreated = innerGauge.MainIndicatorCreated;
				}

				if (isIndicatorCreated)
				{
					((IIndicator)GetInnerGauge()).Value = ((IIndicator)RelatedGauge).Value;
				}
			}
		}

		internal bool UpdateBoundValue()
		{
			return false;
		}
		#endregion

		#region Internal properties
		private BaseGauge InnerGauge
		{
			get
			{
				return m_innerGauge;
			}
		}
		#endregion

		#region Public methods
		/// <include file='includes.xml' path='docs/doc[@for="GfxGaugeInnerDesignerToolEx.GetInnerGauge"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public BaseGauge GetInnerGauge()
		{
			return m_innerGauge;
		}

		/// <summary>
		/// Disposes of the resources (other than memory) used by the <see cref="InnerBaseGauge"/>.
		/// </summary>
		public void Dispose()
		{
			// Repeated calls do nothing once m_dispose is set.
			if (m_dispose) return;
			// Captured up front and used at the end to notify the owner that its component state
			// changed.
			BaseGauge ownerGauge = RelatedGauge;
			// A null Collection means the wrapper was never added, or was already removed; any
			// other collection type than InnerGaugeCollection makes the cast throw.
			InnerGaugeCollection innerGaugesCollection = (InnerGaugeCollection)((IElementItem)this).Collection;

			if (innerGaugesCollection != null)
			{
				innerGaugesCollection.Remove(this);
			}

			// The wrapper owns the wrapped gauge, so it disposes it too.
			GetInnerGauge().Dispose();

			// Site is only assigned by a designer, so at run time this step is skipped.
			if (Site != null)
			{
				Site.Container.Remove(this as IComponent);
			}

			if (ownerGauge != null)
			{
				ShareUtils.NotifyComponentChange(ownerGauge);
			}

			// Set last: if an earlier step throws, the flag stays false and a later call runs the
			// steps again.
			m_dispose = true;
		}

		#endregion

		#region Component model

		/// <summary>
		/// Gets or sets the designer site of the wrapper; it is null outside design time.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public System.ComponentModel.ISite Site
		{
			get { return m_site; }
			set { m_site = value; }
		}

		internal override Aligner CreateAligner(DravoTec.WinForms.Gauge.Tree.UpdateEventArgs e)
		{
			// Sizes the aligned box from the wrapped gauge's border box. When the two gauges have
			// different orientations, width and height are swapped, so 200 x 50 becomes 50 x 200.
			// The second point is then (25, -100), half the width and minus half the height.
			// RelatedGauge must be set, or the orientation check throws.
			IRenderingSystem innerRenderingSystem = GetInnerGauge().RenderingSystem;
			SizeF borderSize = innerRenderingSystem.BorderBoundingBox.Size;

			if (innerRenderingSystem.Orientation != RelatedGauge.RenderingSystem.Orientation)
			{
				borderSize = new SizeF(borderSize.Height, borderSize.Width);
			}

			return new Aligner(this, borderSize, new PointF(borderSize.Width / 2, -borderSize.Height / 2));
		}
		#endregion

		#region Internal routines

		/// <summary>
		/// Base wrapper keeps the inherited angle; InnerVerticalGauge overrides this to add a
		/// rotation.
		/// </summary>
		protected override float AppliedAngle
		{
			get
			{
				float angle = base.AppliedAngle;
				return angle;
			}
		}

		/// <summary>
		/// Builds one container holding the wrapped gauge under the InnerGauge slot. The four
		/// property-manager overrides below use it to pass their work on to the nested gauge.
		/// </summary>
		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = new PropertyManager.ContainerCollection(1);
			containers.Add(m_innerGauge, PropertyIndex.InnerGauge);
			return containers;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Order matters and must match RestorePropertyManagers: own state at (level, index),
			// then the base at level + 1, index 0, then the wrapped gauge at level + 1 under the
			// InnerGauge slot. The base call sets the out flags, and the container call can only
			// raise them, through ref.
			Properties.SaveState(savedPropertyManagers, level, index);

			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			GetPropertyManagerContainers().ResolveNestedProperties(
				ref Properties,
				savedPropertyManagers,
				level + 1, 
				PropertyIndex.InnerGauge,
				reverseOperations, ref isAnyPropertySet, ref isAnyPropertyDirty);
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Reads in exactly the order ResolveNestedProperties wrote, so the stream stays
			// aligned.
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);

			GetPropertyManagerContainers().RestorePropertyManagers(
				ref Properties,
				savedPropertyManagers,
				level + 1,  
				PropertyIndex.InnerGauge,
				reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			GetPropertyManagerContainers().ResetDirty(ref Properties);
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			GetPropertyManagerContainers().MakeSetDirty(ref Properties);
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			// Base fields are written first, then this level's manager state. LinkToMainValue is
			// written only when ShouldSerialize allows it, while the wrapped gauge is always
			// written as a nested object.
			base.Save(writer);

			bool m_loadingFromResources = false;	// loading from resources
			if (m_loadingFromResources) return;

			Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.LinkToMainValue))
			{
				writer.Write("LinkToMainValue", m_linkToMainValue);
			}

			writer.WriteObject("InnerGauge", m_innerGauge, null);
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool m_loadingFromResources = false;	// loading from resources
			if (m_loadingFromResources) return;

			Properties.Load(reader);

			// True when the reader's style, masked with Full, equals exactly PartialDefStyle. In
			// that style, values missing from the stream are reset to their defaults instead of
			// keeping what is in memory.
			bool wasSerializedInLibrariesSection = (reader.Style & PersistableStyle.Full) == PersistableStyle.PartialDefStyle;

			// LinkToMainValue
			bool isSerialized = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.LinkToMainValue))
			{
				bool value = false;
				isSerialized = reader.Read("LinkToMainValue", ref value);
				if (isSerialized)
				{
					m_linkToMainValue = Properties.Set<bool>(value, PropertyIndex.LinkToMainValue);
				}
			}

			// Example: a PartialDefStyle stream without LinkToMainValue resets it to false, while
			// a full-style stream leaves the current value alone.
			if (wasSerializedInLibrariesSection && !isSerialized) ResetLinkToMainValue();

			isSerialized = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.InnerGauge))
			{
				// ReadObject receives the current gauge, and the field is replaced only if the
				// stream held an InnerGauge entry.
				BaseGauge value = (BaseGauge)reader.ReadObject("InnerGauge", m_innerGauge, null, out isSerialized);
				if (isSerialized)
				{
					m_innerGauge = value;
				}
			}
			// In the partial style, an absent InnerGauge entry resets the existing wrapped gauge
			// instead of keeping its state.
			if (wasSerializedInLibrariesSection && !isSerialized)
				m_innerGauge.Reset();
		}

		#endregion

		#region Serialization handling
		/// <summary>
		/// Component-model naming pattern ShouldSerialize&lt;Property&gt;: the designer writes
		/// LinkToMainValue only when its slot is marked set.
		/// </summary>
		[System.Reflection.Obfuscation(Exclude = true)]		// For Mono
		private bool ShouldSerializeLinkToMainValue()
		{
			return Properties.IsSet(PropertyIndex.LinkToMainValue);
		}

		/// <summary>
		/// Resets <see cref="LinkToMainValue"/> to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetLinkToMainValue()
		{
			// Stores the default (false) through the manager's Reset and repaints; the linked
			// value is not re-copied here.
			m_linkToMainValue = Properties.Reset<bool>(PropertyIndex.LinkToMainValue, c_defaultLinkToMainValue);
			Repaint();
		}

		#endregion

		#region Events
		///<include file='includes.xml' path='docs/doc[@for="InnerBaseGauge.Disposed"]/*' />
		public event EventHandler Disposed;
		#endregion
	}

	/// <summary>
	/// Adds a Size stored as a fraction pair, defaulting to 0.5 by 0.5. Its own manager has no
	/// nested slots (new int[0]), so it only chains to the base for nested work.
	/// </summary>
	[DefaultProperty("Size")]
	public abstract class InnerBaseLinearGauge : InnerBaseGauge, IPropertyManagerContainer
	{
		private static class PropertyIndex
		{
			public const int Size = 0;
		}

		#region Constants
		private static readonly SizeF s_defaultSize = new SizeF(0.5f, 0.5f);

		private static readonly string[] PropertyNames = new string[] { "Size" };
		#endregion

		#region Private fields
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

		private SizeF m_size;
		#endregion

		#region Constructor
		protected InnerBaseLinearGauge(BaseGauge innerGauge)
			: base(innerGauge)
		{
			SetDefaultValues();
		}
		#endregion

		#region Public propertirs
		[EldevexCategory(EldevexCategoryType.Layout)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[TypeConverter(typeof(DravoTec.WinForms.Gauge.Designer.SizeFTypeConverter))]
		[Editor("DravoTec.Designer.Gauge.RelativeSizeEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		public SizeF Size
		{
			get
			{
				// An unset Size reads as s_defaultSize, whatever m_size holds.
				return Properties.IsSet(PropertyIndex.Size) ? m_size : s_defaultSize;
			}
			set
			{
				m_size = Properties.Set<SizeF>(value, PropertyIndex.Size);
				InvalidateGauge();
			}
		}

		/// <include file='includes.xml' path='docs/doc[@for="GfxItemLineDesigner.GfxSizeFSerialized"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
		[Browsable(false)]
		public GfxSizeF SerializedSize
		{
			// Designer-facing mirror of Size: Size itself is hidden from code serialization, and
			// this wraps it in GfxSizeF, with the setter converting back and going through Size.
			get
			{
				return new GfxSizeF(Size);
			}
			set
			{
				Size = (SizeF)value;
			}
		}
		/// <include file='includes.xml' path='docs/doc[@for="GfxItemLineDesigner.GfxSizeFSerialized_ShouldSerialize"]/*' />
		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public bool ShouldSerializeSerializedSize()
		{
			// Serialized only when Size has been set, which matches ShouldSerializeSize.
			return ShouldSerializeSize();
		}
		#endregion

		#region Private routines
		/// <summary>
		/// Applies default values to corresponding properties.
		/// </summary>
		private void SetDefaultValues()
		{
			m_size = s_defaultSize;
		}
		#endregion

		#region Property manager


		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = null;
			return containers;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Saves own state, then the base at level + 1. There is no nested container here, so
			// this level adds its own flags by OR. Example: base reports false/false and Size is
			// set, which gives isAnyPropertySet = true.
			Properties.SaveState(savedPropertyManagers, level, index);

			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
			isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			// Same order as ResolveNestedProperties: own state first, then the base one level
			// deeper.
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);
		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			Properties.MakeSetDirty();
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			bool m_loadingFromResources = false;	// loading from resources
			if (m_loadingFromResources) return;

			Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.Size))
			{
				writer.Write("Size", m_size);
			}
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool m_loadingFromResources = false;	// loading from resources
			if (m_loadingFromResources) return;

			Properties.Load(reader);

			// Same partial-style rule as in the base Load: an absent Size is reset rather than
			// kept.
			bool wasSerializedInLibrariesSection = (reader.Style & PersistableStyle.Full) == PersistableStyle.PartialDefStyle;
			
			bool isSerialized = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Size))
			{
				SizeF value = new SizeF();
				isSerialized = reader.Read("Size", ref value);
				if (isSerialized)
				{
					m_size = Properties.Set<SizeF>(value, PropertyIndex.Size);
				}
			}
			if (wasSerializedInLibrariesSection && !isSerialized) ResetSize();
		}

		#endregion

		#region Serialization handling
		[System.Reflection.Obfuscation(Exclude = true)]		// For Mono
		private bool ShouldSerializeSize()
		{
			return Properties.IsSet(PropertyIndex.Size);
		}


		/// <summary>
		/// Resets <see cref="Size"/> to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSize()
		{
			m_size = Properties.Reset<SizeF>(PropertyIndex.Size, new SizeF());
		}

		#endregion

	}

	/// <summary>
	/// Wraps a DigitalPanel; the public constructor creates a fresh panel for the wrapper to own.
	/// </summary>
	[GaugeToolboxBitmap(typeof(InnerDigitalPanel))]
	public sealed class InnerDigitalPanel : InnerBaseLinearGauge
	{
        public InnerDigitalPanel() : base(new DigitalPanel()) { }
		internal InnerDigitalPanel(DigitalPanel innerGauge)
			: base(innerGauge)
		{
		}

		[EldevexDescription("InnerDigitalPanel.DigitalPanel")]
		[EldevexCategory(EldevexCategoryType.Layout)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		public DigitalPanel DigitalPanel
		{
			get
			{
				// Typed view of GetInnerGauge; the cast throws if the held gauge is not a
				// DigitalPanel.
				return (DigitalPanel)GetInnerGauge();
			}
		}
	}

	/// <summary>
	/// Wraps a HorizontalGauge; the typed property below casts GetInnerGauge in the same way.
	/// </summary>
	[GaugeToolboxBitmap(typeof(InnerHorizontalGauge))]
	public sealed class InnerHorizontalGauge : InnerBaseLinearGauge
	{
        public InnerHorizontalGauge() : base(new HorizontalGauge()) { }
		internal InnerHorizontalGauge(HorizontalGauge innerGauge)
			: base(innerGauge)
		{
		}

		[EldevexCategory(EldevexCategoryType.Layout)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[EldevexDescription("InnerHorizontalGauge.HorizontalGauge")]
		[NotifyParentProperty(true)]
		public HorizontalGauge HorizontalGauge
		{
			get
			{
				return (HorizontalGauge)GetInnerGauge();
			}
		}
	}

	/// <summary>
	/// Wraps a VerticalGauge and rotates it when it sits in a gauge of another type.
	/// </summary>
	[GaugeToolboxBitmap(typeof(InnerVerticalGauge))]
	public sealed class InnerVerticalGauge : InnerBaseLinearGauge
	{
        public InnerVerticalGauge() : base(new VerticalGauge()) { }
		internal InnerVerticalGauge(VerticalGauge innerGauge)
			: base(innerGauge)
		{
		}

		[EldevexCategory(EldevexCategoryType.Layout)]
		[NotifyParentProperty(true)]
		[EldevexDescription("InnerVerticalGauge.VerticalGauge")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		public VerticalGauge VerticalGauge
		{
			get
			{
				return (VerticalGauge)GetInnerGauge();
			}
		}

		protected override float AppliedAngle
		{
			get
			{
				// Starts from Angle, not base.AppliedAngle. It adds 90 when the outer gauge's
				// runtime type differs from the wrapped one. Example: Angle 0 inside a
				// HorizontalGauge gives 90, and inside a VerticalGauge gives 0. RelatedGauge must
				// be set, or GetType throws.
				float angle = Angle;
				if (RelatedGauge.GetType() != GetInnerGauge().GetType())
				{
					angle += 90;
				}

				return angle;
			}
		}
	}


	/// <summary>
	/// Wraps a RadialGauge. Its Size is a single positive fraction, default 0.5, turned into a
	/// root-node size on every update.
	/// </summary>
	[GaugeToolboxBitmap(typeof(InnerRadialGauge))]
	[DefaultProperty("Size")]
	public sealed class InnerRadialGauge : InnerBaseGauge, ISizeable, IPropertyManagerContainer
	{
		private static class PropertyIndex
		{
			public const int Size = 0;
		}

		private const float c_defaultSize = 0.5f;

		#region Constants
		private static readonly string[] PropertyNames = new string[] { "Size" };
		#endregion

		private float m_size = c_defaultSize;
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[0]);

		public InnerRadialGauge() : base(new RadialGauge()) { }
		internal InnerRadialGauge(RadialGauge gauge) : base(gauge) { }

		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			base.rootNode_Update(sender, e);
			// Runs after the base update has attached the inner root. The node size is half the
			// outer gauge's system width for Size. Example: if ToSystemWidth(0.5f) returns 100,
			// the node size is 50.
			this.RootNode.Size = RelatedGauge.RenderingSystem.ToSystemWidth(Size) / 2;
		}

		/// <summary>
		/// The Percentage attribute bounds the designer editor to 0.1–1.0; the setter itself only
		/// rejects values at or below zero.
		/// </summary>
		[DefaultValue(c_defaultSize)]
		[EldevexCategory(EldevexCategoryType.Layout)]
		[Percentage(0.1f, 1.0f)]
		[Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		public float Size
		{
			get
			{
				return m_size;
			}
			set
			{
				// Zero and negative sizes throw ArgumentException, and the stored value is left
				// unchanged.
				if (value <= 0)
				{
					throw new ArgumentException("The size should be greater than zero.");
				}
				m_size = Properties.Set<float>(value, PropertyIndex.Size);

				InvalidateGauge();
			}
		}

		[EldevexCategory(EldevexCategoryType.Layout)]
		[EldevexDescription("InnerRadialGauge.RadialGauge")]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
		[NotifyParentProperty(true)]
		public RadialGauge RadialGauge
		{
			get
			{
				return (RadialGauge)GetInnerGauge();
			}
		}

		#region Property manager


		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			PropertyManager.ContainerCollection containers = null;

			return containers;
		}

		[CLSCompliant(false)]
		protected override void ResolveNestedProperties(BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// Same pattern as the linear wrapper: save own state, recurse into the base at level +
			// 1, then OR in this level's set/dirty flags.
			Properties.SaveState(savedPropertyManagers, level, index);

			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			isAnyPropertySet = isAnyPropertySet || Properties.IsAnySet;
			isAnyPropertyDirty = isAnyPropertyDirty || Properties.IsAnyDirty;
		}

		[CLSCompliant(false)]
		protected override void RestorePropertyManagers(BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
		{
			Properties.RestoreFromState(savedPropertyManagers, level, index);

			base.RestorePropertyManagers(savedPropertyManagers, level + 1, 0, reverseOperations);

		}

		protected override void ResetDirty()
		{
			base.ResetDirty();
			Properties.ResetDirty();
		}

		protected override void MakeSetDirty()
		{
			base.MakeSetDirty();
			Properties.MakeSetDirty();
		}

		[CLSCompliant(false)]
		protected override void Save(IPersistWriter writer)
		{
			base.Save(writer);
			bool m_loadingFromResources = false;	// loading from resources
			if (m_loadingFromResources) return;

			Properties.Save(writer);

			if (Properties.ShouldSerialize(writer, PropertyIndex.Size))
			{
				writer.Write("Size", m_size);
			}
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);
			bool m_loadingFromResources = false;	// loading from resources
			if (m_loadingFromResources) return;

			Properties.Load(reader);

			// An absent Size in a PartialDefStyle stream falls back to c_defaultSize through
			// ResetSize.
			bool wasSerializedInLibrariesSection = (reader.Style & PersistableStyle.Full) == PersistableStyle.PartialDefStyle;
			bool isSerialized = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.Size))
			{
				float value = 0;
				isSerialized = reader.Read("Size", ref value);
				if (isSerialized)
				{
					m_size = Properties.Set<float>(value, PropertyIndex.Size);
				}
			}
			if (wasSerializedInLibrariesSection && !isSerialized) ResetSize();
		}

		#endregion

		#region Serialization handling
		[System.Reflection.Obfuscation(Exclude = true)]		// For Mono
		private bool ShouldSerializeSize()
		{
			return Properties.IsSet(PropertyIndex.Size);
		}

		/// <summary>
		/// Resets <see cref="Size"/> to its default value.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSize()
		{
			// Restores 0.5 through the manager; no repaint is requested here.
			m_size = Properties.Reset<float>(PropertyIndex.Size, c_defaultSize);
		}
		#endregion
	}

	#region InnerGaugeCollection
	/// <summary>
	/// Typed list of wrappers owned by one BaseGauge; the overrides below enforce single ownership
	/// and one level of nesting.
	/// </summary>
	[Editor("DravoTec.Designer.Gauge.InnerGaugeCollectionEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
	public sealed class InnerGaugeCollection : BaseGaugeElementCollection
	{
		#region Public properties
		[NotifyParentProperty(true)]
		public InnerBaseGauge this[int index]
		{
			get
			{
				// Throws InvalidCastException if the list holds something other than an
				// InnerBaseGauge.
				return ((InnerBaseGauge)List[index]);
			}
		}
		#endregion

		internal InnerGaugeCollection(BaseGauge gauge)
			: base(gauge)
		{
		}

		#region Protected routines

		/// <summary>
		/// Runs before the item enters the list. It rejects a wrapper whose gauge already has an
		/// OuterGauge, meaning it sits in some collection. It also rejects inserts when this
		/// collection's owner is itself an inner gauge, so nesting stays one level deep. Values
		/// that are not wrappers skip both checks.
		/// </summary>
		protected override void OnInsert(int index, object value)
		{
			InnerBaseGauge innerGauge = value as InnerBaseGauge;
			if (innerGauge != null)
			{
				if (innerGauge.GetInnerGauge().OuterGauge != null)
				{
					throw new InvalidOperationException("The gauge is already inserted in another InnerGauge collection.");
				}
				if (RelatedGauge != null && RelatedGauge.OuterGauge != null)
				{
					throw new InvalidOperationException("An InnerGauge cannot have another InnerGauge.");
				}
			}
			base.OnInsert(index, value);
		}

		/// <summary>
		/// UpdateLinkedValue needs RelatedGauge, which is only available once the base has finished
		/// the insert, so the value copy must follow that call.
		/// </summary>
		protected override void OnInsertComplete(int index, object value)
		{
			// This makes a relation between innergauge and gauge, so all initializations
			// can be done here.
			base.OnInsertComplete(index, value);
			((InnerBaseGauge)value).UpdateLinkedValue();
			((InnerBaseGauge)value).UpdateBoundValue();
		}

		#endregion


		#region Public methods

		/// <include file='includes.xml' path='docs/doc[@for="InnerGaugeCollection.Remove"]/*' />
		public void Remove(InnerBaseGauge innerGauge)
		{
			base.Remove(innerGauge);
		}

		/// <include file='includes.xml' path='docs/doc[@for="InnerGaugeCollection.IndexOf"]/*' />
		public int IndexOf(InnerBaseGauge innerGauge)
		{
			return base.IndexOf(innerGauge);
		}

		/// <include file='includes.xml' path='docs/doc[@for="InnerGaugeCollection.Add"]/*' />
		public int Add(InnerBaseGauge innerGauge)
		{
			return base.Add(innerGauge);
		}

		/// <include file='includes.xml' path='docs/doc[@for="InnerGaugeCollection.Insert"]/*' />
		public void Insert(int index, InnerBaseGauge innerGauge)
		{
			base.Insert(index, innerGauge);
		}

		/// <include file='includes.xml' path='docs/doc[@for="InnerGaugeCollection.AddRange"]/*' />
		public void AddRange(InnerBaseGauge[] innerGauges)
		{
			// Adds one at a time: if an item fails OnInsert, the items before it stay added. A
			// null array makes the foreach throw NullReferenceException.
			foreach (InnerBaseGauge item in innerGauges)
			{
				Add(item);
			}
		}

		/// <include file='includes.xml' path='docs/doc[@for="InnerGaugeCollection.Contains"]/*' />
		public bool Contains(InnerBaseGauge innerGauge)
		{
			return base.Contains(innerGauge);
		}

		#endregion
	}
	#endregion
}
