/*
 * Collects paint statistics in static fields: counts of new brushes and pens and of filled or
 * drawn rectangles and polygons, an overall stopwatch, and a paint stopwatch that adds up time
 * across StartPaint/EndPaint pairs. Each method carries Conditional("DEBUGPAINT"), so calls to it
 * are dropped unless that symbol is defined where the call is compiled. Start has to run before
 * End, because End stops both stopwatches.
 */
using System.Diagnostics;

namespace SysaVo.WinForms.Internal
{
	public sealed class PaintProfiler
	{
        static int rectFill, rectDraw, polyFill, polyDraw, newBrush, newPen;
        static Stopwatch sw, swPaint;

        [Conditional("DEBUGPAINT")]
        static public void Start()
        {
            rectFill = rectDraw = polyFill = polyDraw = newBrush = newPen = 0;
            sw = new Stopwatch();
            sw.Start();
            // Created stopped; only StartPaint runs it, and its time accumulates over repeated
            // start and stop pairs.
            swPaint = new Stopwatch();
        }

        [Conditional("DEBUGPAINT")]
        static public void End()
        {   
            sw.Stop();
            swPaint.Stop();
        }

        [Conditional("DEBUGPAINT")]
        static public void NewBrush()
        {
            newBrush++;
        }

        [Conditional("DEBUGPAINT")]
        static public void NewPen()
        {
            newPen++;
        }

        [Conditional("DEBUGPAINT")]
        static public void NewRectangleFill()
        {
            rectFill++;
        }
        [Conditional("DEBUGPAINT")]
        static public void NewRectangleDraw()
        {
            rectDraw++;
        }

        [Conditional("DEBUGPAINT")]
        static public void NewPolygonFill()
        {
            polyFill++;
        }

        [Conditional("DEBUGPAINT")]
        static public void NewPolygonDraw()
        {
            polyDraw++;
        }

        [Conditional("DEBUGPAINT")]
        static public void StartPaint()
        {
            if (swPaint != null)
                swPaint.Start();
        }

        [Conditional("DEBUGPAINT")]
        static public void EndPaint()
        {
            if (swPaint != null)
                swPaint.Stop();
        }
	}
}
