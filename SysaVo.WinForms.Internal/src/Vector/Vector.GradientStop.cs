/*
 * Holds one gradient stop: an offset, a colour and an opacity, filled by parsing attribute text or
 * by SetValue. Opacity goes into the colour's alpha only when the colour arrives through SetValue,
 * which also marks the stop as resolved so the brush rebuilds its blend. SplitStops turns a stop
 * array into parallel colour and offset arrays.
 */
namespace SysaVo.WinForms.Internal.Vector;

using System.Drawing;

internal sealed class GradientStop : XamlObject, IXamlObject
{
	private float offset;
	private Color color;
	private bool resolved;
	private float opacity;

	public GradientStop()
	{
		this.color = Color.Empty;
		this.offset = 0f;
		this.opacity = 1f;
	}

	public GradientStop(float offset, Color color)
	{
		this.offset = offset;
		this.color = color;
	}

	public float GetOffset()
	{
		return this.offset;
	}

	public Color GetColor()
	{
		return this.color;
	}

	internal bool IsResolved()
	{
		return this.resolved;
	}

	public static void SplitStops(GradientStop[] stops, out Color[] colors, out float[] offsets)
	{
		int count = stops.Length;
		colors = new Color[count];
		offsets = new float[count];
		for (int i = 0; i < count; i++)
		{
			GradientStop stop = stops[i];
			colors[i] = stop.GetColor();
			offsets[i] = stop.GetOffset();
		}
	}

	/// <summary>
	/// Each property has a short and a long name. A parsed colour keeps its own alpha, and a parsed
	/// opacity is only stored here.
	/// </summary>
	public override bool ParseValue(string name, string value)
	{
		switch (name)
		{
		case "O":
		case "Offset":
			this.offset = VectorUtils.ParseFloat(value);
			return true;
		case "C":
		case "Color":
			this.color = VectorUtils.ParseColor(value);
			return true;
		case "A":
		case "Opacity":
			this.opacity = VectorUtils.ParseFloat(value);
			return true;
		default:
			return false;
		}
	}

	/// <summary>
	/// Any opacity other than 1 replaces the alpha, e.g. 0.5 gives 127, so the opacity has to be
	/// set first. Other names are handed to the base class.
	/// </summary>
	public override bool SetValue(string name, object value)
	{
		if (name == "C" || name == "Color")
		{
			this.color = (Color)value;
			if (this.opacity != 1f)
			{
				this.color = Color.FromArgb((int)(this.opacity * 255f), (int)this.color.R, (int)this.color.G, (int)this.color.B);
			}
			this.resolved = true;
			return true;
		}
		return base.SetValue(name, value);
	}
}
