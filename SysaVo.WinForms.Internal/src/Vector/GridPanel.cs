/*
 * Lays out child shapes in a grid of rows and columns declared in markup. SetValue collects track
 * definitions in markup order, and the attached Grid. or g. attributes store each child's row,
 * column and spans in its parent data. Before painting or building a clip path, InitArray sizes
 * the rows against the height and the columns against the width, giving every track a size and an
 * offset. Sum then turns a child's cell and span into a rectangle, inside which the child is moved
 * by its location and shrunk by its margins.
 */
namespace SysaVo.WinForms.Internal.Vector
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Drawing2D;

    internal class GridPanel : ContainerShape
    {
        /// <summary>
        /// Created when the first definition is added. It stays null if the markup declares none,
        /// and the layout code then leaves that axis undivided.
        /// </summary>
        private List<TrackDefinition> rowDefinitions;
        private List<TrackDefinition> columnDefinitions;

        /// <summary>
        /// Every RowDefinitions or ColumnDefinitions value is appended, so index 0 is the first
        /// declared track. A value of the wrong type is ignored but still reported as handled.
        /// </summary>
        public override bool SetValue(string name, object value)
        {
            switch(name)
            {
                case "RowDefinitions":
                case "RD":
                    {
                        RowDefinition rd = value as RowDefinition;

                        if (rd != null) {
                            if (rowDefinitions == null)
                                rowDefinitions = new List<TrackDefinition>();
                            rowDefinitions.Add(rd);
                        }
                    }
                    break;

                case "ColumnDefinitions":
                case "CD":
                    {
                        ColumnDefinition cd = value as ColumnDefinition;

                        if (cd != null) {
                            if (columnDefinitions == null)
                                columnDefinitions = new List<TrackDefinition>();
                            columnDefinitions.Add(cd);
                        }
                    }
                    break;

                default:
                    return base.SetValue(name, value);
            }
            return true;
        }

        /// <summary>
        /// Per-child placement stored in the shape's parent data. The defaults, row 0, column 0 and
        /// spans of one, put a child in the first cell.
        /// </summary>
        private class CellData
        {
            public int row;
            public int column;
            public int rowSpan;
            public int columnSpan;

            public CellData()
            {
                rowSpan = 1;
                columnSpan = 1;
            }
        }

        /// <summary>
        /// Strips the Grid. or g. prefix, so Grid.Row and g.R both reach the Row case. A child that
        /// is not a Shape returns false. The CellData is created on first use, and an unrecognised
        /// sub-property still returns true with nothing set.
        /// </summary>
        public override bool HandleChildValue(object child, string childName, object value)
        {
            const int prefixLen = 5;
            const int shortPrefixLen = 2;
            int sptr;
            Shape shape;
            CellData pd;

            String subPropertyName;

            if (childName.StartsWith("Grid.")) {
                sptr = prefixLen;
            } else if (childName.StartsWith("g.")) {
                sptr = shortPrefixLen;
            } else
                return base.HandleChildValue(child, childName, value);

            subPropertyName = childName.Substring(sptr);

            shape = child as Shape;
            if (shape == null) return false;
            pd = shape.m_parentData as CellData;
            if (pd == null) {
                pd = new CellData();
                shape.m_parentData = pd;
            }

            switch(subPropertyName) {
                case "Row":
                case "R":
                    pd.row = Convert.ToInt32(value);
                    break;
                case "Column":
                case "C":
                    pd.column = Convert.ToInt32(value);
                    break;
                case "RowSpan":
                    pd.rowSpan = Convert.ToInt32(value);
                    break;
                case "ColumnSpan":
                    pd.columnSpan = Convert.ToInt32(value);
                    break;
            }
            return true;
        }

        /// <summary>
        /// Works in two passes. The first gives Pixel tracks their own value and Auto tracks the
        /// largest measured extent of their children, adds both to totalSpace and sums the Star
        /// weights. The second shares what is left among Star tracks by weight and assigns running
        /// offsets.
        /// </summary>
        private void InitArray(IGraphicsEx g, List<TrackDefinition> array, SizeF size, bool isHoriz)
        {
            float totalSpace, unConstrained, available, pos;
            int index;

            // Rows take the height and columns take the width.
            available = isHoriz ? size.Width : size.Height;
            if (array == null || array.Count == 0)
                return;
            totalSpace = 0;
            unConstrained = 0;
            index = 0;
            foreach(TrackDefinition gd in array) {
                float lsz;

                lsz = gd.GetUnit().Value;
                switch(gd.GetUnit().UnitType) {
                case UnitType.Pixel:
                    totalSpace += lsz;
                    gd.SetSize(lsz);
                    break;

                case UnitType.Star:
                    unConstrained += lsz;
                    break;

                case UnitType.Auto:
                    {
                        lsz = 0;
                        // Children are measured against the whole panel size, and only their
                        // starting row or column is compared, so spans are ignored here. A child
                        // without cell data counts as track 0.
                        foreach(Shape shch in shapes) {
                            CellData pd;
                            int v;
                            SizeF csz;

                            pd = shch.m_parentData as CellData;
                            if (pd == null)
                                pd = new CellData();
                            v = isHoriz ? pd.column : pd.row;
                            if (v != index)
                                continue;
                            csz = shch.Measure(g, size);
                            lsz = Math.Max(lsz, (isHoriz ? csz.Width: csz.Height));
                            // The minimum is applied only when some child lies in the track, so an
                            // empty Auto track stays at 0.
                            lsz = Math.Max(gd.GetMinSize(), lsz);
                        }

                        totalSpace += lsz;
                        gd.SetSize(lsz);
                    }
                    break;
                }
                ++index;
            }

            // Example: a width of 300 with tracks Pixel 100, Star 1 and Star 2 gives totalSpace
            // 100 and unConstrained 3, leaving 200. The stars get 66.67 and 133.33, and the
            // offsets are 0, 100 and 166.67.
            available -= totalSpace;
            pos = 0;
            foreach(TrackDefinition gd in array) {
                switch(gd.GetUnit().UnitType) {
                case UnitType.Star:
                    gd.SetSize(available * (gd.GetUnit().Value / unConstrained));
                    break;
                }
                gd.SetOffset(pos);
                pos += gd.GetSize();
            }
        }

        /// <summary>
        /// Adds the first spanned track's offset to offset and returns the total size of count
        /// tracks from start. Example: sizes 50, 100, 50 at offsets 0, 50, 150, with start 1 and
        /// count 2, add 50 to offset and return 150.
        /// </summary>
        private float Sum(List<TrackDefinition> array, int start, int count, ref float offset)
        {
            float total;
            offset += array[start].GetOffset();

            total = 0;
            for(int i = 0;i < count;++i) {
                TrackDefinition wd;

                wd = array[start + i];
                total += wd.GetSize();
            }
            return total;
        }

        public override void PaintChildren(IGraphicsEx g, RectangleF bounds, float penWidth, bool dontDraw, ShapePaintInfo shapePaint)
        {
            // When not drawing, the origin is moved to 0,0, so the layout is relative to the panel
            // rather than to its position.
            if (dontDraw) {
                float sp;

                sp = 0;
                bounds.Y = bounds.X = sp;
            }
            {
                SizeF measureSize;
                CellData prev;
                RectangleF runningBounds;

                measureSize = bounds.Size;
                InitArray(g, rowDefinitions, measureSize, false);
                InitArray(g, columnDefinitions, measureSize, true);


                // prev is never reassigned, so every child without cell data is placed at row 0,
                // column 0 with spans of one.
                prev = new CellData();
                runningBounds = bounds;
                foreach(Shape shape in shapes) {
                    CellData pd;

                    pd = shape.m_parentData as CellData;
                    if (pd == null)
                        pd = prev;
                    // With at most one row, the child keeps the panel's full height and Y; columns
                    // below work the same way. runningBounds keeps the panel origin that offsets
                    // are added to, while bounds is overwritten per child.
                    if (rowDefinitions != null && rowDefinitions.Count > 1) {
                        float setPoint;

                        setPoint = runningBounds.Y;
                        bounds.Height =  Sum(rowDefinitions, pd.row, pd.rowSpan, ref setPoint);
                        bounds.Y = setPoint;
                    }

                    if (columnDefinitions != null && columnDefinitions.Count > 1) {
                        float setPoint;

                        setPoint = runningBounds.X;
                        bounds.Width =  Sum(columnDefinitions, pd.column, pd.columnSpan, ref setPoint);
                        bounds.X = setPoint;
                    }


                    {
                        RectangleF realBounds;

                        // orig holds the rectangle from Bounds before the location offset and
                        // margins are applied, and Draw receives both rectangles.
                        realBounds = shape.Bounds(ref bounds);
                        RectangleF orig = realBounds;

                        {
                            PointF loc;

                            // The location is resolved against the cell size, because bounds now
                            // holds the cell.
                            loc = shape.m_location.Locate(bounds.Size);
                            realBounds.Offset(loc);
                        }
                        realBounds = VectorUtils.ApplyMargin(realBounds, shape.m_margins);
                        shape.Draw(g, ref orig, ref realBounds, penWidth, shapePaint);
                    }
                }
            }
        }

        public override GraphicsPath CreateClipPath(IGraphicsEx g, RectangleF bounds, bool dontDraw)
        {
            if (dontDraw) {
                float sp;

                sp = 0;
                bounds.Y = bounds.X = sp;
            }
            GraphicsPath retVal;

            retVal = null;
            {
                SizeF measureSize;
                CellData prev;
                RectangleF runningBounds;

                measureSize = bounds.Size;
                InitArray(g, rowDefinitions, measureSize, false);
                InitArray(g, columnDefinitions, measureSize, true);


                prev = new CellData();
                runningBounds = bounds;
                foreach(Shape shape in shapes) {
                    CellData pd;

                    // Only rounded rectangles contribute to the clip path. They are placed by the
                    // same cell steps as in PaintChildren.
                    if (!(shape is RoundedRectangle))
                        continue;

                    pd = shape.m_parentData as CellData;
                    if (pd == null)
                        pd = prev;
                    if (rowDefinitions != null && rowDefinitions.Count > 1) {
                        float setPoint;

                        setPoint = runningBounds.Y;
                        bounds.Height =  Sum(rowDefinitions, pd.row, pd.rowSpan, ref setPoint);
                        bounds.Y = setPoint;
                    }

                    if (columnDefinitions != null && columnDefinitions.Count > 1) {
                        float setPoint;

                        setPoint = runningBounds.X;
                        bounds.Width =  Sum(columnDefinitions, pd.column, pd.columnSpan, ref setPoint);
                        bounds.X = setPoint;
                    }


                    {
                        RectangleF realBounds;
                        GraphicsPath grPath;

                        realBounds = shape.Bounds(ref bounds);
                        RectangleF orig = realBounds;

                        {
                            PointF loc;

                            loc = shape.m_location.Locate(bounds.Size);
                            realBounds.Offset(loc);
                        }
                        realBounds = VectorUtils.ApplyMargin(realBounds, shape.m_margins);
                        // The path is built from the offset and margin-adjusted rectangle above,
                        // matching where the shape is drawn.
                        grPath = shape.GetPath(g, ref orig, ref realBounds);
                        // Each rounded rectangle replaces the previous result, so the returned
                        // path belongs to the last one in child order. If there is none, the
                        // result is null.
                        retVal = grPath;
                    }
                }
            }
            return retVal;
        }
    }
}
