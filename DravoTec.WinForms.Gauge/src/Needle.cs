using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Reflection;

using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.Customization;
using DravoTec.WinForms.Gauge.Tree;
using DravoTec.WinForms.Gauge.Designer;
using DravoTec.WinForms.Gauge.VectorialEngine;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge
{
	#region Needle

	/// <summary>
	/// Displays a pointer device that indicates a value or measurement on <see cref="Scale"/>.
	/// </summary>
	public sealed class Needle :
		Indicator,
		// <implements interface="DravoTec.WinForms.Gauge.Primitives.ISupportSeveralColors"/>
		ISupportSeveralColors,
		// <implements interface="DravoTec.WinForms.Gauge.Primitives.ISizeable"/>
		ISizeable,
		IPropertyManagerContainer
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="style">Style of needle.</param>
		/// <param name="color">applied color.</param>
		public Needle(NeedleStyle style, System.Drawing.Color color)
			: base(color)
		{
			// The style is set through the property so the property manager records it; the size
			// is written straight to the field, so it is not marked as set and is not serialized
			// until assigned.
			NeedleStyle = style;
			m_size = c_defaultSize;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="style">Style of needle.</param>
		public Needle(NeedleStyle style)
			: this(style, System.Drawing.Color.Empty)
		{
		}

		/// <summary>
		/// Shared default used by the parameterless constructor, the style getter fallback,
		/// ShouldSerializeNeedleStyle and ResetNeedleStyle; changing it changes all four together.
		/// </summary>
		private static NeedleStyle s_defaultStyle = NeedleStyle.Needle04;

		/// <summary>
		/// Default constructor.
		/// </summary>
		public Needle()
			: this(s_defaultStyle)
		{
		}

		NeedleStyle m_needleStyle;

		float m_size;

		const float c_defaultSize = 0.95f;

		/// <summary>
		/// Slot order must match PropertyIndex and PropertyNames: slot 0 is Size, slot 1 is
		/// NeedleStyle.
		/// </summary>
		private PropertyManager Properties = new PropertyManager(PropertyNames, new int[] { 1 });

		/// <summary>
		/// Gets or sets drawing size of the needle.
		/// </summary>
		/// <remarks>
		/// The value is a ratio between the drawing size dedicated to the needle
		/// and the distance between the center of the needle rotation and the center of value.<br></br>
		/// To obtain an exaggerated appearance of the needle, you should use a value greater then 1.0. The less is the value, the smaller
		/// is the needle.
		/// </remarks>
		[Percentage(0.3f, 1.1f)]
		[Editor("DravoTec.Designer.Gauge.PercentageEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		[NotifyParentProperty(true)]
		[EldevexCategory(EldevexCategoryType.Layout)]
		[EldevexDescription("Needle.Size")]
		[DefaultValue(c_defaultSize)]
		public float Size
		{
			get
			{
				return m_size;
			}
			set
			{
				// Zero and negative sizes are rejected before the property manager records the
				// value, so a failed set leaves the old size and its set state unchanged.
				if (value <= 0.0f)
				{
					throw new ArgumentException("The radius should be greater than zero.");
				}
				m_size = Properties.Set(value, PropertyIndex.Size);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets or sets the needle style.
		/// </summary>
		/// <remarks>
		/// The implementation of needles provides different styles of needles in order to display information in a more pleasant way for users.<br></br>
		/// Change the value of this property to one of the enumeration <see cref="NeedleStyle"/> values to modify the appearance of the indicator. <br></br>
		/// The default value of this property is <see cref="NeedleStyle.Needle04"/> style.
		/// </remarks>
		///<image src="~/widgets/Gauge/Needle/NeedleStyles.gif"/>
		[NotifyParentProperty(true)]
		[StyleEditor(2, 6, 0.4f)]
		[RefreshProperties(RefreshProperties.All)]
		[Editor("DravoTec.Designer.Gauge.StyleEditor, DravoTec.Designer.Gauge.8, Version=8.0.5199.27385, Culture=neutral, PublicKeyToken=a1878e2052c08dce", typeof(System.Drawing.Design.UITypeEditor))]
		[EldevexCategory(EldevexCategoryType.Appearance)]
		[EldevexDescription("Needle.Style")]
		public NeedleStyle NeedleStyle
		{
			// The stored field is passed through the property manager, which may supply the
			// default style instead of the field.
			get => Properties.Get(m_needleStyle, PropertyIndex.NeedleStyle, s_defaultStyle);
			set
			{
				m_needleStyle = Properties.Set(value, PropertyIndex.NeedleStyle);
				InvalidateGauge();
			}
		}

		/// <summary>
		/// Gets or sets the style of the needle.
		/// </summary>
		/// <remarks>
		/// Obsolete. <see cref="NeedleStyle"/> instead.
		/// </remarks>
		[Obsolete("Property Style is obsolete. Use NeedleStyle instead.")]
		[Browsable(false)]
		public NeedleStyle Style
		{
			get => NeedleStyle;
			set => NeedleStyle = value;
		}

		/// <exclude/>
		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeStyle()
		{
			// The obsolete Style alias is never serialized; NeedleStyle carries the value, so
			// saving both would write it twice.
			return false;
		}

		/// <exclude/>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[HiddenAPI]
		public bool ShouldSerializeNeedleStyle()
		{
			return NeedleStyle != s_defaultStyle;
		}

		/// <exclude/>
		[HiddenAPI]
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetNeedleStyle()
		{
			NeedleStyle = s_defaultStyle;
		}

		#region ISupportSeveralColors Members

		System.Drawing.Color[] ISupportSeveralColors.AppliedColors
		{
			get
			{
				// Assumes the related scale is a RadialScale; any other scale type makes this cast
				// throw.
				System.Drawing.Color cap_color = ((RadialScale)RelatedScale).Cap.Color;
				// Order must match Masks below: index 0 is the needle colour, index 1 the cap
				// colour.
				return new System.Drawing.Color[] { AppliedColorImpl, cap_color };
			}
		}

		MaskTypes[] ISupportSeveralColors.Masks
		{
			get
			{
				return new MaskTypes[] { MaskTypes.Color, MaskTypes.CapColor };
			}
		}

		#endregion

		#region HitTesting

		/// <summary>
		/// Get add hit zone to get hit test targets from the zone containing the indicator.
		/// </summary>
		/// <returns>Hit detection links to indicator link.</returns>
		protected override HitDetection.IHitTestTarget[] GetLinksToIndicator()
		{
			System.Collections.ArrayList temp = new System.Collections.ArrayList();
			temp.AddRange(base.GetLinksToIndicator());
			// The cap is added only when a gauge is attached and the cap is visible and rotates
			// with this needle, so clicking the cap hits the needle that moves it.
			if (RelatedGauge != null)
			{
				RadialCap cap = ((RadialScale)RelatedScale).Cap;
				if ((cap.Visible) && (cap.GetNeedleToRotateWith() == this))
					temp.Add(cap);
			}
			return (HitDetection.IHitTestTarget[])(temp.ToArray(typeof(HitDetection.IHitTestTarget)));
		}

		internal override bool SupportSubHitZone
		{
			get
			{
				return true;
			}
		}

		#endregion

		#region Update
		private void Repaint()
		{
			InvalidateGauge();
		}

		internal override void rootNode_Update(object sender, UpdateEventArgs e)
		{
			base.rootNode_Update(sender, e);
			// Base update runs first even when hidden; only the needle image is skipped.
			if (!Visible) return;

			MetaDataNeedle md = ResourceLibrary.Current.GetNeedle(NeedleStyle);
			ImageLeaf node;
			node = (ImageLeaf)e.Cache[md.Image].CreateLeaf(this, this);
			node.SetShadow(((Gauge)RelatedGauge).ShadowProvider);
			RootNode.Items.Add(node);
			// Divides by the image's width from centre to right edge, so Size stays a ratio of the
			// scale radius whatever the image's pixel size. Example: Size 0.95 with width 0.5
			// gives a node size of 1.9.
			node.Size = this.Size / node.Dimension.WidthRightToCenter;
			// The needle sits at radius 0, the rotation centre, and is turned to the scale
			// coordinate of the displayed value.
			node.RadialLocation = new RadialPoint(0.0f, RelatedScale.GetCoordinate(ValueDisplayed));
		}

		#endregion

		#region Serialization

		static class PropertyIndex
		{
			public const int Size = 0;

			public const int NeedleStyle = 1;
		}

		static readonly string[] PropertyNames = new string[] { "Size", "NeedleStyle" };

		#region IPropertyManagerContainer

		private PropertyManager.ContainerCollection GetPropertyManagerContainers()
		{
			return null;
		}

		#endregion

		[System.CLSCompliant(false)]
		protected override void ResolveNestedProperties(System.IO.BinaryWriter savedPropertyManagers, int level, int index, bool reverseOperations, out bool isAnyPropertySet, out bool isAnyPropertyDirty)
		{
			// This level's own state is saved first, then the base class writes at level + 1,
			// index 0; RestorePropertyManagers must read in the same order.
			Properties.SaveState(savedPropertyManagers, level, index);
			base.ResolveNestedProperties(savedPropertyManagers, level + 1, 0, reverseOperations, out isAnyPropertySet, out isAnyPropertyDirty);

			isAnyPropertySet |= Properties.IsAnySet;
			isAnyPropertyDirty |= Properties.IsAnyDirty;
		}

		[System.CLSCompliant(false)]
		protected override void RestorePropertyManagers(System.IO.BinaryReader savedPropertyManagers, int level, int index, bool reverseOperations)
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

			Properties.Save(writer);

			var style = writer.Style;

			if (Properties.ShouldSerialize(writer, PropertyIndex.Size))
				writer.Write("Size", m_size);
			writer.WriteObject("NeedleStyle", m_needleStyle, typeof(NeedleStyle));
		}

		[CLSCompliant(false)]
		protected override void Load(IPersistReader reader)
		{
			base.Load(reader);

			Properties.Load(reader);

			var style = reader.Style;

			// A load that is not additive restores defaults for properties absent from the reader,
			// so the result matches the saved state exactly.
			bool resetPropertyToInverseInStyle = (style & SysaVo.WinForms.Internal.PersistableStyle.Additive) == 0;
			bool functionResult = false;


			if (Properties.ShouldSerialize(reader, PropertyIndex.Size))
			{
				float tempSize = 0;
				functionResult = reader.Read("Size", ref tempSize);
				if (functionResult)
					m_size = Properties.Set(tempSize, PropertyIndex.Size);
			}
			// Reached when Size was not read, either because it was not serialized or because the
			// read failed.
			if (resetPropertyToInverseInStyle && !functionResult)
				ResetSize();

			// Cleared so a Size read result cannot count as a NeedleStyle read.
			functionResult = false;
			if (Properties.ShouldSerialize(reader, PropertyIndex.NeedleStyle))
			{
				var temp_NeedleStyle = (NeedleStyle)reader.ReadObject("NeedleStyle", m_needleStyle, typeof(NeedleStyle), out functionResult);
				if (functionResult)
					m_needleStyle = temp_NeedleStyle;
			}
			// The reset uses s_defaultStyle and assigns the field
			// without invalidating the gauge.
			if (resetPropertyToInverseInStyle && !functionResult)
				m_needleStyle = s_defaultStyle;
		}


		[Obfuscation(Exclude = true)]
		private bool ShouldSerializeSize()
		{
			return Properties.IsSet(PropertyIndex.Size);
		}

		/// <exclude/>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public void ResetSize()
		{
			// The property manager clears the set flag and returns the default, so
			// ShouldSerializeSize becomes false.
			m_size = Properties.Reset(PropertyIndex.Size, c_defaultSize);
			Repaint();
		}

		#endregion
	}

	#endregion
}
