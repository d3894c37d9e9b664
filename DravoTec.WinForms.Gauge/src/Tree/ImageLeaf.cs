/*
 * Draws a cached vectorial image as a tree leaf and answers hit tests against its shapes. The
 * constructor builds the hit zones once. Selected shape paths are cloned into leaf-local
 * coordinates with Dimension.LocalTransform, and the image's sub hit tests are cloned and pointed
 * at this leaf's target. At draw time the colours from the IColorable are written into the masks.
 * The image is then drawn through those masks, using MaskBrushesCache when one is set. Mask
 * visibility affects drawing, ShadowPath and HitTestPaths.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections;

using SysaVo.WinForms.Internal;
using DravoTec.WinForms.Gauge.HitDetection;
using DravoTec.WinForms.Gauge.Primitives;
using DravoTec.WinForms.Gauge.VectorialEngine;

namespace DravoTec.WinForms.Gauge.Tree
{
	internal class ImageLeaf : GraphicalLeaf, IMaskable
	{
		private readonly IColorable m_colorable;
		private readonly MaskCollection m_masks;
		private readonly HitZoneShapeBinaryRelation[] m_hitZoneShapeRelations;
		private MaskGdiCache m_maskCache;
		private readonly ImageLeafDimension m_dimension;
		private readonly CachedImage m_image;
		private SubHitTest[] m_subHitZones;
		
		public ImageLeaf(IHitTestTarget target, IColorable colorable, CachedImage image, Flipping flipping)
			: this(target, colorable, image, flipping, Customization.SymmetricProjection.None)
		{
		}
		
		public ImageLeaf(IHitTestTarget target, IColorable colorable, CachedImage image)
			: this(target, colorable, image, Flipping.NoFlip)
		{
		}

        public ImageLeaf(IHitTestTarget target, IColorable colorable, CachedImage image, Flipping flipping, Customization.SymmetricProjection projection)
            : base(target)
		{
			m_colorable = colorable;
			m_image = image;
            m_masks = image.CreateDefaultMasks();
            // Must be set before the loop below, which reads Dimension.LocalTransform.
            m_dimension = new ImageLeafDimension(image, flipping, projection);
			
			ArrayList relations = new ArrayList();
			bool imageHasMasks = m_image.HasMasks;
			for(int i = 0; i < m_image.Shapes.Count; i++)
			{
				VectorialShape shape = m_image.Shapes[i];
				// With masks, a shape becomes a hit zone only if it has at least one mask bit and
				// no SpecialEffects bit. A shape whose Masks is only Color qualifies; a shape with
				// Masks 0, or with SpecialEffects among its bits, does not. Without masks, every
				// shape qualifies.
				if(!imageHasMasks || ((shape.Masks & MaskTypes.SpecialEffects) == 0 && shape.Masks != 0))
				{
					// The clone is transformed so the image's own shape path stays in image
					// coordinates. The relation owns the clone and disposes it.
					GraphicsPath path = shape.Path.Clone() as GraphicsPath;
					path.Transform(this.Dimension.LocalTransform);
					relations.Add(new HitZoneShapeBinaryRelation(path, shape));
				}
			}
			m_hitZoneShapeRelations = (HitZoneShapeBinaryRelation[]) relations.ToArray(typeof(HitZoneShapeBinaryRelation));
			
			// Relies on base(target) having set Target, because each cloned sub hit test is
			// retargeted to it.
			this.SetSubHitZones();
		}

		public void SetXOrVisibility(MaskTypes maskType, bool visibility)
		{
			m_masks.SetXOrVisibility(maskType, visibility);
		}

		public void SetExactVisibility(MaskTypes maskType, bool visibility)
		{
			m_masks.SetExactVisibility(maskType, visibility);
		}
		
		private void SetSubHitZones()
		{
			m_subHitZones = m_image.CloneSubHitTests();
			foreach(SubHitTest subHitTest in m_subHitZones)
			{
				subHitTest.SetTarget(this.Target);
			}
		}

		public ImageLeafDimension Dimension
		{
			get
			{
				return m_dimension;
			}
		}

		/// <summary>
		/// The leaf owns the cache it holds. Setting a new value disposes the previous cache, and
		/// Dispose releases the current one.
		/// </summary>
		public MaskGdiCache MaskBrushesCache
		{
			get
			{
				return m_maskCache;
			}
			set
			{
				if(m_maskCache != null)
				{
					m_maskCache.Dispose();
				}
				m_maskCache = value;
			}
		}

		public MaskCollection Masks
		{
			get
			{
				return m_masks;
			}
		}
		
		public override SubHitTest[] SubHitTestPaths
		{
			get
			{
				return m_subHitZones;
			}
		}

		/// <summary>
		/// Builds a new path on each call, which the caller owns and must dispose. Shadow masks are
		/// used if any exist, otherwise Color masks. Only shapes with a visible mask of that type
		/// are included.
		/// </summary>
		public override System.Drawing.Drawing2D.GraphicsPath ShadowPath
		{
			get
			{
                MaskTypes maskType = MaskTypes.Shadow;
                if (this.Masks.CountMask(MaskTypes.Shadow) == 0)
                {
                    maskType = MaskTypes.Color;
                }
				
				GraphicsPath path = new GraphicsPath();
                Mask mask;
				foreach(VectorialShape shape in m_image.Shapes)
				{
					// Shapes without a mask in the collection are skipped.
					mask = Masks[shape];
                    if (mask != null && (mask.Type & maskType) != 0 && mask.Visible)
					{
						path.AddPath(shape.Path, false);
					}
				}

				// Shapes are collected in image coordinates and moved into leaf space once at the
				// end.
				path.Transform(this.Dimension.LocalTransform);
				return path;
			}
		}
		
		/// <summary>
		/// Releases everything the leaf created: the dimension, the mask cache, the cloned sub hit
		/// tests and the transformed hit-zone paths.
		/// </summary>
		public override void Dispose()
		{
			m_dimension.Dispose();

			if(m_maskCache != null)
			{
				m_maskCache.Dispose();
			}
			if(m_subHitZones != null)
			{
				foreach(SubHitTest subHitZone in m_subHitZones)
				{
					subHitZone.Dispose();
				}
			}
			foreach(HitZoneShapeBinaryRelation hzsr in m_hitZoneShapeRelations)
			{
				hzsr.Dispose();
			}

			base.Dispose();
		}
		
		/// <summary>
		/// Filters hit zones by mask type only. Visibility is ignored, so hidden shapes are still
		/// returned.
		/// </summary>
		public GraphicsPath[] GetHitTestPaths(MaskTypes maskType)
		{
			return GetHitTestPaths(maskType, false, true);
		}
		
		/// <summary>
		/// When the leaf has no masks, both filters are dropped and every hit-zone path is
		/// returned. The arrays hold the relations' own paths, so callers must not dispose them.
		/// </summary>
		private GraphicsPath[] GetHitTestPaths(MaskTypes maskType, bool ignoreMaskType, bool ignoreVisible)
		{
			if(this.Masks.Count == 0)
			{
				ignoreMaskType = true;
				ignoreVisible = true;
			}
			
			ArrayList list = new ArrayList();
			Mask mask;
			foreach(HitZoneShapeBinaryRelation hzsr in m_hitZoneShapeRelations)
			{
				mask = Masks[hzsr.Shape];
				if(ignoreVisible || mask.Visible)
				{
					if(ignoreMaskType || (hzsr.Shape.Masks & maskType) != 0)
					{
						list.Add(hzsr.Path);
					}
				}
			}

			return (GraphicsPath[]) list.ToArray(typeof(GraphicsPath));
		}

		/// <summary>
		/// Returns every visible hit zone, whatever its mask type.
		/// </summary>
		public override GraphicsPath[] HitTestPaths
		{
			get
			{
				return this.GetHitTestPaths(MaskTypes.None, true, false);
			}
		}
		
		/// <summary>
		/// The colour is always overwritten. The alpha comes from the IColorable only when the mask
		/// has no transparency of its own.
		/// </summary>
		private void SetColorInMasks(Mask[] masks, Color color)
		{
			foreach(Mask mask in masks)
			{
				mask.Color = color;
				if(!mask.IsTransparencyDefined)
				{
					mask.AlphaTransparency = m_colorable.AlphaTransparency;
				}
			}
		}

		protected override void PostDraw(IGraphicsEx g)
		{
			object graphState = g.Save();
			Matrix transform = g.Transform;
			// Prepending makes the local transform act on image coordinates first, before the
			// existing world transform.
			transform.Multiply(this.Dimension.LocalTransform, MatrixOrder.Prepend);
			g.Transform = transform;

			// apply the colors
			if(m_colorable is ISupportSeveralColors)
			{
				ISupportSeveralColors colors = (ISupportSeveralColors) m_colorable;
				// Masks[i] is paired with AppliedColors[i], so AppliedColors needs at least as
				// many entries as Masks.
				for(int i = 0; i < colors.Masks.Length; i++)
				{
					Mask[] specificMasks = this.Masks.GetSubset(colors.Masks[i]);
					this.SetColorInMasks(specificMasks, colors.AppliedColors[i]);
				}
			}
			else
			{
				this.SetColorInMasks(this.Masks.GetSubset(MaskTypes.Color), m_colorable.AppliedColor);
			}

			if(m_maskCache != null)
			{
				m_image.Draw(g, this.Masks, m_maskCache);
			}
			else
			{
				m_image.Draw(g, this.Masks);
			}

			g.Restore(graphState);
		}

		/// <summary>
		/// Pairs a shape with its hit path in leaf coordinates. Dispose frees only the path,
		/// because the shape belongs to the cached image.
		/// </summary>
		private sealed class HitZoneShapeBinaryRelation : IDisposable
		{
			private readonly GraphicsPath m_path;
			private readonly VectorialShape m_shape;

			public HitZoneShapeBinaryRelation(GraphicsPath path, VectorialShape shape)
			{
				m_path = path;
				m_shape = shape;
			}

			public GraphicsPath Path
			{
				get
				{
					return m_path;
				}
			}

			public VectorialShape Shape
			{
				get
				{
					return m_shape;
				}
			}
			
			public void Dispose()
			{
				m_path.Dispose();
			}
		}
	}
}
