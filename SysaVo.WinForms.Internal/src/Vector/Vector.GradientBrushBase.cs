/*
 * Builds fill brushes or stroke pens for gradients from gradient stops collected through AddChild
 * and an optional relative transform set through SetValue. On the first CreateObject the stops are
 * padded to span 0 to 1, put in ascending order and turned into a cached ColorBlend, which can be
 * reversed; a stop whose colour later arrives through SetValue causes a rebuild. Opacity is
 * applied through a second cached blend tied to the last opacity used. Subclasses supply
 * CreateState and CreateBrush, and the base passes them a matrix built from RelativeTransform and
 * the bounds. GradientState carries per-shape geometry and stretches a blend over an offset or
 * mirrored span.
 */
namespace SysaVo.WinForms.Internal.Vector;

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;

internal abstract class GradientBrushBase : VectorBrush, IXamlObject
{
	/// <summary>
	/// Opacity that ScaledColorBlend was last built for; 1 means no scaled blend has been built.
	/// </summary>
	protected float Scale;
	protected ColorBlend ScaledColorBlend;
	/// <summary>
	/// Blend built from the padded stops; null until the first CreateObject, then reused.
	/// </summary>
	protected ColorBlend ColorBlend;
	public PointF StartPoint;
	public PointF EndPoint;
	public Color StartColor;
	public Color EndColor;
	/// <summary>
	/// When true, BuildColorBlend flips the colour order and mirrors the positions.
	/// </summary>
	protected bool Reverse;
	protected Transform RelativeTransform;
	private List<GradientStop> stops;
	private Brush brush;
	private Pen pen;

	public abstract Brush CreateBrush(IGraphicsEx graphics, ColorBlend blend, GradientBrushBase.GradientState state, Matrix matrix, float opacity);

	public GradientBrushBase()
	{
		this.Scale = 1f;
	}

	protected virtual GradientBrushBase.GradientState CreateState(IGraphicsEx graphics, Shape shape, ref RectangleF bounds)
	{
		return null;
	}

	public override void Dispose()
	{
		if (this.brush != null)
		{
			this.brush.Dispose();
			this.brush = null;
		}
		if (this.pen != null)
		{
			this.pen.Dispose();
			this.pen = null;
		}
	}

	/// <summary>
	/// Keeps each alpha and replaces the colour channels, e.g. alpha 128 with red 255, green 0,
	/// blue 0 gives a half-transparent red.
	/// </summary>
	private Color[] ReplaceRgb(Color[] colors, byte red, byte green, byte blue)
	{
		Color[] array = new Color[colors.Length];
		for (int i = 0; i < colors.Length; i++)
		{
			array[i] = Color.FromArgb((int)colors[i].A, (int)red, (int)green, (int)blue);
		}
		return array;
	}

	/// <summary>
	/// Returns the same instance at opacity 1; otherwise a new blend sharing the Positions array.
	/// The byte cast truncates, so 0.5 times alpha 255 gives 127.
	/// </summary>
	private ColorBlend ApplyOpacity(ColorBlend blend, float opacity)
	{
		if (opacity == 1f)
		{
			return blend;
		}
		Color[] colors = blend.Colors;
		ColorBlend colorBlend = new ColorBlend(colors.Length);
		colorBlend.Positions = blend.Positions;
		Color[] array = new Color[colors.Length];
		for (int i = 0; i < array.Length; i++)
		{
			Color color = colors[i];
			array[i] = Color.FromArgb((int)((byte)(opacity * (float)color.A)), (int)color.R, (int)color.G, (int)color.B);
		}
		colorBlend.Colors = array;
		return colorBlend;
	}

	/// <summary>
	/// With reverse, colours [R, G, B] at [0, 0.3, 1] become [B, G, R] at [0, 0.7, 1]: inner
	/// positions become 1 - p and the ends are forced to 0 and 1.
	/// </summary>
	private ColorBlend BuildColorBlend(List<GradientStop> stops, bool reverse, out Color startColor, out Color endColor)
	{
		GradientStop[] array = stops.ToArray();
		Color[] colors;
		float[] positions;
		GradientStop.SplitStops(array, out colors, out positions);
		// The code indexes colors[0] and colors[count - 1], so at least one stop is required.
		int count = colors.Length;
		if (reverse)
		{
			Color[] reversedColors = new Color[count];
			float[] reversedPositions = new float[count];
			for (int i = 0; i < count; i++)
			{
				reversedColors[i] = colors[count - i - 1];
				if (i > 0 && i < count - 1)
				{
					reversedPositions[i] = 1f - positions[count - i - 1];
				}
			}
			colors = reversedColors;
			positions = reversedPositions;
			positions[0] = 0f;
			positions[count - 1] = 1f;
		}
		startColor = colors[0];
		endColor = colors[count - 1];
		ColorBlend colorBlend = new ColorBlend(colors.Length);
		colorBlend.Positions = positions;
		colorBlend.Colors = colors;
		return colorBlend;
	}

	public override object CreateObject(IGraphicsEx graphics, Shape shape, float opacity, ref RectangleF bounds, float strokeWidth, StrokeAttributes stroke, ref bool handled, ref bool temporary)
	{
		// The stops list is padded in place, so later rebuilds see the padded stops.
		if (this.ColorBlend == null && this.stops != null)
		{
			bool ascending = true;
			// The direction is inferred whenever there are at least two stops, from the offsets
			// of the first two.
			if (this.stops.Count >= 2)
			{
				ascending = this.stops[0].GetOffset() < this.stops[1].GetOffset();
			}
			if (ascending)
			{
				// Stops at 0.2 red and 0.8 blue gain a red stop at 0 and a blue stop at 1, giving
				// four stops.
				if (this.stops[0].GetOffset() != 0f)
				{
					this.stops.Insert(0, new GradientStop(0f, this.stops[0].GetColor()));
				}
				if (this.stops[this.stops.Count - 1].GetOffset() != 1f)
				{
					this.stops.Add(new GradientStop(1f, this.stops[this.stops.Count - 1].GetColor()));
				}
			}
			else
			{
				if (this.stops[0].GetOffset() != 1f)
				{
					// The 1f stop is inserted at index 0, before the first stop, and its colour
					// copies stop 0.
					this.stops.Insert(0, new GradientStop(1f, this.stops[0].GetColor()));
				}
				if (this.stops[this.stops.Count - 1].GetOffset() != 0f)
				{
					this.stops.Add(new GradientStop(0f, this.stops[this.stops.Count - 1].GetColor()));
				}
				// The padded stops run from 1 down to 0; they are turned round so that the
				// blend positions rise from 0 to 1.
				this.stops.Reverse();
			}
			// StartColor and EndColor receive the first and last colours after any reversal.
			this.ColorBlend = this.BuildColorBlend(this.stops, this.Reverse, out this.StartColor, out this.EndColor);
		}
		temporary = true;
		// A stop whose colour came through SetValue forces a rebuild and resets the opacity cache;
		// the flag is not cleared here, so this happens on every call while such a stop exists.
		foreach (GradientStop stop in this.stops)
		{
			if (stop.IsResolved())
			{
				this.Dispose();
				this.ColorBlend = this.BuildColorBlend(this.stops, this.Reverse, out this.StartColor, out this.EndColor);
				this.ScaledColorBlend = null;
				this.Scale = 1f;
				break;
			}
		}
		// The base returns null; a subclass may also change bounds through the ref.
		GradientBrushBase.GradientState state = this.CreateState(graphics, shape, ref bounds);
		ColorBlend colorBlend;
		if (opacity == 1f)
		{
			colorBlend = this.ColorBlend;
		}
		else
		{
			// The scaled blend is rebuilt only when opacity changes, so two calls at 0.5 build it
			// once.
			if (this.Scale != opacity)
			{
				this.Scale = opacity;
				this.ScaledColorBlend = this.ApplyOpacity(this.ColorBlend, opacity);
			}
			if (this.ScaledColorBlend == null)
			{
				colorBlend = this.ColorBlend;
			}
			else
			{
				colorBlend = this.ScaledColorBlend;
			}
		}
		Brush result = this.CreateBrushInBounds(graphics, colorBlend, state, bounds, opacity);
		// A stroke width of -1 asks for a fill, so the brush itself is returned.
		if (strokeWidth == -1f)
		{
			return result;
		}
		if (this.pen != null)
		{
			return this.pen;
		}
		// The pen wraps the gradient brush; stroke attributes are applied when given.
		Pen strokePen = new Pen(result, strokeWidth);
		if (stroke != null)
		{
			VectorUtils.ApplyStrokeAttributes(strokePen, stroke);
		}
		return strokePen;
	}

	public Brush CreateBrushInBounds(IGraphicsEx graphics, ColorBlend blend, GradientBrushBase.GradientState state, RectangleF bounds, float opacity)
	{
		RectangleF rectangleF = bounds;
		// The transform is resolved against these bounds with an empty origin.
		Matrix matrix = Transform.GetMatrix(this.RelativeTransform, rectangleF, PointF.Empty);
		return this.CreateBrush(graphics, blend, state, matrix, opacity);
	}

	public override bool SetValue(string name, object value)
	{
		if (name != null)
		{
			// Only "RelativeTransform" and its short form "RT" are accepted; a value of another
			// type makes the cast throw.
			if (!(name == "RelativeTransform") && !(name == "RT"))
			{
				return false;
			}
			this.RelativeTransform = (Transform)value;
			return true;
		}
		return false;
	}

	public override bool AddChild(object child)
	{
		if (this.stops == null)
		{
			this.stops = new List<GradientStop>();
		}
		// Stops keep the order in which they were added; a child of another type makes the cast
		// throw.
		this.stops.Add((GradientStop)child);
		return true;
	}

	internal class GradientState
	{
		public PointF InitialStart;
		public PointF InitialEnd;
		public PointF Start;
		public PointF End;
		public float Span;
		public float Length;
		public float Offset;
		public Color StartColor;
		public Color EndColor;
		public bool Mirrored;
		public bool Dirty;
		public bool Ready;

		/// <summary>
		/// The owner's start and end colours are copied now, so they are those of the blend built
		/// before this state.
		/// </summary>
		public GradientState(GradientBrushBase owner, PointF start, PointF end)
		{
			this.InitialStart = start;
			this.InitialEnd = end;
			this.StartColor = owner.StartColor;
			this.EndColor = owner.EndColor;
			this.Start = this.InitialStart;
			this.End = this.InitialEnd;
			this.Mirrored = false;
		}

		public GradientState(GradientBrushBase owner) : this(owner, owner.StartPoint, owner.EndPoint)
		{
		}

		/// <summary>
		/// Maps blend positions onto a line of this Length on which the gradient covers Span from
		/// Offset. With Offset 0, Span 50, Length 100 and positions [0, 1], the result is [0, 0.5,
		/// 1] with colours [c0, c1, c1]. With Offset 25 it is [0, 0.25, 0.75, 1] with colours [c0,
		/// c0, c1, c1].
		/// </summary>
		public ColorBlend ComputeBlend(ColorBlend blend, float opacity, bool[] skipOpacity)
		{
			if (this.Mirrored)
			{
				// Start and End stay swapped only while the blend is built and are swapped back
				// before returning.
				VectorUtils.Swap(ref this.Start, ref this.End);
			}
			float shift = this.Offset / this.Length;
			int extra = 2;
			int first = 1;
			if (this.Offset == 0f)
			{
				extra = 1;
				first = 0;
			}
			int count = blend.Positions.Length;
			float[] positions = new float[count + extra];
			positions[0] = 0f;
			for (int i = 0; i < count; i++)
			{
				float position = blend.Positions[i] * this.Span;
				// Mirroring reflects the inner positions within the span; the first and last stay
				// put.
				if (this.Mirrored && i != 0 && i != count - 1)
				{
					position = this.Span - position;
				}
				positions[i + first] = position / this.Length + shift;
			}
			positions[positions.Length - 1] = 1f;
			Color[] colors = blend.Colors;
			if (opacity != 1f)
			{
				// Colours are copied so the caller's blend is left as it is; skipOpacity, indexed
				// by source colour, leaves that colour's alpha alone.
				colors = new Color[count];
				Array.Copy(blend.Colors, colors, count);
				for (int i = 0; i < count; i++)
				{
					Color color = colors[i];
					if (skipOpacity == null || !skipOpacity[i])
					{
						colors[i] = Color.FromArgb((int)(color.A * opacity), (int)color.R, (int)color.G, (int)color.B);
					}
				}
			}
			Color[] resultColors = new Color[count + extra];
			// Mirrored blends take the colours in reverse, and the padding stops use the reversed
			// end colours.
			if (this.Mirrored)
			{
				resultColors[0] = colors[count - 1];
				resultColors[resultColors.Length - 1] = colors[0];
				for (int i = 0; i < count; i++)
				{
					resultColors[i + first] = colors[count - i - 1];
				}
			}
			else
			{
				resultColors[0] = colors[0];
				resultColors[resultColors.Length - 1] = colors[count - 1];
				Array.Copy(colors, 0, resultColors, first, count);
			}
			ColorBlend result = new ColorBlend();
			result.Colors = resultColors;
			result.Positions = positions;
			if (this.Mirrored)
			{
				VectorUtils.Swap(ref this.Start, ref this.End);
			}
			return result;
		}
	}
}
