/*
 * Paints a CategoryBar from skin bitmaps and numbers read from embedded resources named after the
 * chosen style. The constructor loads a mask and a border bitmap, bar options, inset rectangles,
 * gaps and the source cells of three eight-cell frames. It saves the host's gaps and colors for
 * RestoreCategoryBar, then overrides the gaps. PaintItem draws part 0 as the frame of the active
 * work area, and part 1 or 2 as the current or other item header. Each PainterItem draws its cells
 * around a rectangle, fills the middle with a color and hands back the inner area. The mask is
 * tinted through shared ImageAttributes that UpdateColors keeps in step with the bar's face color,
 * and UpdateColors also drops the cached side strips.
 */
namespace DravoTec.WinForms.CategBar
{
   using DravoTec.WinForms.CategBar.Internal;
   using System;
   using System.ComponentModel;
   using System.Drawing;
   using System.Drawing.Imaging;
   using System.Globalization;
   using System.Windows.Forms;
   using SysaVo.WinForms.Internal;
   using ImageAttributes = System.Drawing.Imaging.ImageAttributes;

   /// <summary>
   /// Implements both the painter contract and ambient color notification for one host bar.
   /// </summary>
   sealed internal class DefaultCategoryBarPainter : ICategoryBarPainter, IAmbientNotification
   {
      /// <summary>
      /// Number of frame parts: 0 frames the active work area, 1 the current item and 2 every other
      /// item.
      /// </summary>
      private const int kResource = 3;
      /// <summary>
      /// Cells per part, in source order: top-left, top middle, top-right, left side, right side,
      /// bottom-left, bottom middle, bottom-right; the Paint helpers address them as RectIndex plus
      /// 0 to 7.
      /// </summary>
      private const int kPartCount = 8;

      private CategoryBar fCategoryBar;
      /// <summary>
      /// The mask is drawn tinted and the border is drawn over it untinted; both use the same cell
      /// rectangles.
      /// </summary>
      private Bitmap fMask, fBorder;
      /// <summary>
      /// Source rectangles of all 24 cells, indexed by a part's RectIndex (0, 8 or 16) plus the
      /// cell number.
      /// </summary>
      private Rectangle[] fRects;
      private PainterItem[] fParts;
      /// <summary>
      /// Shared tint for the bar's face color; fTintColor records which color it was built for, so
      /// PainterItem.Paint can reuse it instead of building a temporary one.
      /// </summary>
      private ImageAttributes fImageAttributes;
      private Color fTintColor;
      private BarOptions fFlags;
      /// <summary>
      /// Left, top, right and bottom insets (as built by ReadRectangle) between the work area and
      /// its frame, used when BarOptions.Expanded is set.
      /// </summary>
      private Rectangle fInnerSpace;
      /// <summary>
      /// Host settings saved by the constructor and put back by RestoreCategoryBar.
      /// </summary>
      private int fOldBorderGap;
      private Size fOldButtonGap;
      private ColorButton fOldColors;

      public DefaultCategoryBarPainter(CategoryBar host, CategoryBarStyle categbarStyle)
      {
         fCategoryBar = host;
         IBitmapCatalog rr = new EmbeddedResourceReader("Res.", categbarStyle.ToString());
         int imbOfs, imbFirst, partCount;

         rr.HasEntry("Border.txt");
         fBorder = rr.GetBitmap("Border.bmp");
         fMask = rr.GetBitmap("Mask.bmp");
         // Black mask pixels become transparent, so only the shaped region takes the tint.
         fMask.MakeTransparent(Color.Black);

         // Counts are consumed in sequence: bar options, four inner-space values, border gap,
         // button gap width and height, then three part records read by PainterItem.Load.
         fFlags = (BarOptions)rr.GetCount();
         fInnerSpace = ReadRectangle(rr);

         int borderGap = rr.GetCount();
         Size buttonGap = new Size(rr.GetCount(), rr.GetCount());

         fParts = new PainterItem[kResource];
         fRects = new Rectangle[kResource * kPartCount];

         // Each Load returns the tallest cell of its row; partCount sums these so the next part's
         // row starts below, while imbFirst advances by eight. Example: rows of heights 6 and 9
         // put part 1 at y 6 and part 2 at y 15.
         for(partCount = 0, imbFirst = 0, imbOfs = 0; imbOfs < kResource; imbOfs++)
         {
            fParts[imbOfs] = new PainterItem(this);
            partCount += fParts[imbOfs].Load(rr, partCount, fRects, ref imbFirst);
         }
         rr.Dispose();

         // Part 0 always gets Highlighted, so its side strips go through the 200-pixel strip cache
         // in Draw.
         fParts[0].Options |= ItemOptions.Highlighted;

         // Saved before being overwritten so that RestoreCategoryBar can undo the override.
         fOldBorderGap = fCategoryBar.BorderGap;
         fOldButtonGap = fCategoryBar.ButtonGap;
         fOldColors = fCategoryBar.Colors.Clone();
         fCategoryBar.BorderGap = borderGap;
         fCategoryBar.ButtonGap = buttonGap;
         fCategoryBar.Flags &= ~(CategoryBar.BarFlags)0x110;
      }

      Rectangle ICategoryBarPainter.PaintExternal(IGraphicsEx gfx, Rectangle rect, Size itemHeight, ColorButton colors)
      {
         return rect;
      }

      /// <summary>
      /// An active item first gets the work area frame. Then the header is framed with part 1 if it
      /// is current or part 2 otherwise, and the caption goes into the inner area that Paint leaves
      /// in itemRect.
      /// </summary>
      void ICategoryBarPainter.PaintItem(IGraphicsEx gfx, Rectangle itemRect, Rectangle workRect, Category category, ColorButton colors, PainterItemStates states, Size itemHeight)
      {
         bool current = (states & PainterItemStates.Current) != 0;
         PainterItem[] paint;
         int type;
         int height;

         if((states & PainterItemStates.Active) != 0)
         {// active: paint the work area
            if((fFlags & BarOptions.Expanded) != 0)
            {
               // With Left, Top and Bottom this moves X left by inner.Left, widens by inner.Left
               // plus inner.Right and adds inner.Bottom to the height, the inverse of the Child
               // case of the interface AdjustRect.
               AdjustRect(ref workRect, ref fInnerSpace, BorderSides.Left | BorderSides.Top | BorderSides.Bottom);
               // The frame is stretched up to itemRect.Y so it also encloses the header; e.g. work
               // Y 40 with item Y 20 gives Y 20 and 20 more pixels of height.
               height = workRect.Y - itemRect.Y;
               workRect.Y -= height;
               workRect.Height += height;
            }
            // workRect is a by-value copy, so the inner area that Paint writes back is discarded
            // here.
            fParts[0].Paint(gfx.Graphics, ref workRect, fCategoryBar.Colors.Inside);
         }

         if(current && (fFlags & BarOptions.Expanded) != 0)
         {
            // Insets the current header by inner.Left on the left, inner.Top on top and
            // inner.Right on the right, so it sits inside the expanded frame.
            ShrinkRect(ref itemRect, ref fInnerSpace, BorderSides.Left | BorderSides.Top | BorderSides.Right);
         }

         paint = fParts;
         if(current)
         {
            type = 1;
         }
         else
         {
            type = 2;
         }

         // Paint shrinks itemRect by the part's Bounds, so DrawCaption gets the area inside the
         // frame.
         paint[type].Paint(gfx.Graphics, ref itemRect, colors.Face);
         fCategoryBar.DrawCaption(gfx, itemRect, category, colors, false, current);
      }

      /// <summary>
      /// Draws a dark line between two white ones, the white lines one pixel short on the left and
      /// two on the right. It returns 3, the rows consumed, matching SeparatorSize.
      /// </summary>
      int ICategoryBarPainter.PaintSeparator(IGraphicsEx gfx, ColorButton colors, Rectangle itemRect, int top, bool autoHeight)
      {
         Pen pen = new Pen(colors.DarkerColor);
         gfx.DrawLine(Pens.White, itemRect.X + 1, top, itemRect.Right - 2, top);
         ++top;
         gfx.DrawLine(pen, itemRect.X, top, itemRect.Right, top);
         ++top;
         gfx.DrawLine(Pens.White, itemRect.X + 1, top, itemRect.Right - 2, top);
         pen.Dispose();
         return 3;
      }

      void ICategoryBarPainter.Recalculate(int textHeight, ref PainterSizes sizes)
      {
         PainterItem regular = fParts[2];
         // Height is text plus the regular part's top and bottom insets, spacing above and below,
         // and two pixels. Example: text 13, insets 3 and 5 and spacing 2 give 13+3+5+4+2 = 27,
         // raised to the cell height if that is larger.
         int height = (textHeight + regular.Bounds.Top + regular.Bounds.Bottom) + 2 * fCategoryBar.Spacing + 2;

         sizes.ItemHeight = Math.Max(height, regular.CellSize.Height);
      }

      Rectangle ICategoryBarPainter.AdjustRect(PainterRect which, Rectangle rect)
      {
         // Child insets by the inner space: X += left, width loses left plus right and height
         // loses bottom. ChildToBorder takes one pixel off each side horizontally. Scroll moves
         // one pixel left and two down and drops six pixels of height. Other values return rect
         // unchanged.
         switch(which)
         {
            case PainterRect.Child:
               ShrinkRect(ref rect, ref fInnerSpace, BorderSides.Left | BorderSides.Top | BorderSides.Bottom);
               break;

            case PainterRect.ChildToBorder:
               rect.X += 1;
               rect.Width -= 2;
               break;

            case PainterRect.Scroll:
               rect.X -= 1;
               rect.Y += 2;
               rect.Height -= 6;
               break;
         }
         return rect;
      }

      Size ICategoryBarPainter.CalcMinSize(IGraphicsEx gfx, string text, Font font)
      {
         Size minSize = gfx.MeasureString(text, font).ToSize();
         // Adds 12 pixels of horizontal room to the measured text; the height stays the text
         // height.
         minSize.Width += 12;
         return minSize;
      }

      PainterFlags ICategoryBarPainter.Flags => PainterFlags.NoBackground;

      /// <summary>
      /// Retrieves the required size of the separator (where the value can differ for different Painter implementations).
      /// </summary>
      Size ICategoryBarPainter.SeparatorSize => new Size(3, 3);

      Color ICategoryBarPainter.SeparatorColor(ColorButton colors)
      {
         return colors.DarkerColor;
      }

      /// <summary>
      /// Puts back the gaps and colors saved at construction. Flags is read after the copy and
      /// written back last, so the Inside assignment leaves Flags as read here; Inside is restored
      /// only when Focused is clear.
      /// </summary>
      void ICategoryBarPainter.RestoreCategoryBar()
      {
         fCategoryBar.BorderGap = fOldBorderGap;
         fCategoryBar.ButtonGap = fOldButtonGap;
         ControlColorHelper.CopyColors(fCategoryBar.Colors, fOldColors);

         ObjectFlags flags = fCategoryBar.Colors.Flags;

         if((flags & ObjectFlags.Focused) == 0)
         {
            fCategoryBar.Colors.Inside = fOldColors.Inside;
         }

         fCategoryBar.Colors.Flags = flags;
      }

      /// <summary>
      /// When the saved colors lack Focused, Inside becomes a light shade of the new face color.
      /// Then the tint is rebuilt and every part's cached strips are dropped, because they were
      /// drawn with the old tint.
      /// </summary>
      void IAmbientNotification.UpdateColors(IAmbientDisplay category)
      {
         ControlColorHelper.ApplyAmbient(category, fCategoryBar.Colors, fOldColors);

         if((fOldColors.Flags & ObjectFlags.Focused) == 0)
         {
            fCategoryBar.Colors.Inside = ControlColorHelper.LightColor(fCategoryBar.Colors.Face);
         }
         fCategoryBar.Colors.Flags = fOldColors.Flags;

         TintFrames(fCategoryBar.Colors.Face);

         foreach(PainterItem part in fParts)
         {
            part.ReleaseImages();
         }
      }

      void IDisposable.Dispose()
      {
         fMask.Dispose();
         fBorder.Dispose();
         if(fImageAttributes != null)
         {
            fImageAttributes.Dispose();
         }
      }

      /// <summary>
      /// Replaces the shared attributes and records the color they match, which PainterItem.Paint
      /// compares against.
      /// </summary>
      private void TintFrames(Color color)
      {
         if(fImageAttributes != null)
         {
            fImageAttributes.Dispose();
         }
         fTintColor = color;
         fImageAttributes = NewTintAttributes(fTintColor);
      }

      #region static methods
      /// <summary>
      /// Insets rect using inner as four insets. Left moves X right by inner.Left, the Right flag
      /// moves Y down by inner.Top, Top takes inner.Right off the width and Bottom takes
      /// inner.Bottom off the height. Example: inner from 2,3,4,5 with all four flags turns
      /// (0,0,100,30) into (2,3,94,22).
      /// </summary>
      private static void ShrinkRect(ref Rectangle rect, ref Rectangle inner, BorderSides sides)
      {
         if((sides & BorderSides.Left) != 0)
         {
            rect.X += inner.Left;
            rect.Width -= inner.Left;
         }
         if((sides & BorderSides.Right) != 0)
         {
            rect.Y += inner.Top;
            rect.Height -= inner.Top;
         }
         if((sides & BorderSides.Top) != 0)
         {
            rect.Width -= inner.Right;
         }
         if((sides & BorderSides.Bottom) != 0)
         {
            rect.Height -= inner.Bottom;
         }
      }

      /// <summary>
      /// Inverse of ShrinkRect for the same flags and inner, growing rect by the same amounts.
      /// </summary>
      private static void AdjustRect(ref Rectangle rect, ref Rectangle inner, BorderSides sides)
      {
         if((sides & BorderSides.Left) != 0)
         {
            rect.X -= inner.Left;
            rect.Width += inner.Left;
         }
         if((sides & BorderSides.Right) != 0)
         {
            rect.Y -= inner.Top;
            rect.Height += inner.Top;
         }
         if((sides & BorderSides.Top) != 0)
         {
            rect.Width += inner.Right;
         }
         if((sides & BorderSides.Bottom) != 0)
         {
            rect.Height += inner.Bottom;
         }
      }

      /// <summary>
      /// Scales red, green and blue by the color's channels over 255 and leaves alpha, since
      /// ColorMatrix starts as identity. Example: (255,128,0) keeps the mask's red, about halves
      /// green and removes blue.
      /// </summary>
      private static ImageAttributes NewTintAttributes(Color color)
      {
         ImageAttributes attribs = new ImageAttributes();
         ColorMatrix alpha = new ColorMatrix();

         alpha.Matrix00 = color.R / 255.0f;
         alpha.Matrix11 = color.G / 255.0f;
         alpha.Matrix22 = color.B / 255.0f;

         attribs.SetWrapMode(System.Drawing.Drawing2D.WrapMode.Tile);
         attribs.SetColorMatrix(alpha, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);

         return attribs;
      }

      /// <summary>
      /// Reads x, y, r and b and stores them so that Left, Top, Right and Bottom give them back.
      /// Example: 2,3,4,5 becomes (2,3,2,2) with Right 4 and Bottom 5, which ShrinkRect uses as
      /// insets.
      /// </summary>
      internal static Rectangle ReadRectangle(IBitmapCatalog rr)
      {
         int x = rr.GetCount(), y = rr.GetCount(), r = rr.GetCount(), b = rr.GetCount();
         return new Rectangle(x, y, r - x, b - y);
      }
      #endregion

      #region nested types
      // used for both vertical and horizontal
      internal sealed class PainterItem
      {
         /// <summary>
         /// Height of a cached side strip; a longer side repeats it and clips the last copy.
         /// </summary>
         private const int kCacheHeight = 200;

         internal ItemOptions Options;
         /// <summary>
         /// CellSize.Height is a lower bound on the item height in Recalculate.
         /// </summary>
         internal Size CellSize;
         /// <summary>
         /// Insets inside the frame, applied by Paint to the caller's rectangle and used in
         /// Recalculate.
         /// </summary>
         internal Rectangle Bounds;
         internal DefaultCategoryBarPainter Owner;
         /// <summary>
         /// Index of this part's first cell in fRects.
         /// </summary>
         internal int RectIndex;
         /// <summary>
         /// Cached side strips, StartImage for the right side and EndImage for the left, built only
         /// with Highlighted and cleared by ReleaseImages.
         /// </summary>
         internal Bitmap StartImage, EndImage;


         internal PainterItem(DefaultCategoryBarPainter owner)
         {
            this.Owner = owner;
         }

         /// <summary>
         /// Reads options, cell size and bounds, then a description of 16 comma-separated integers
         /// in invariant culture, a width and height per cell. Cells are laid left to right at y =
         /// parts; e.g. "4,6,10,6,..." gives (0,parts,4,6), then (4,parts,10,6). Fewer than 16
         /// values or a non-integer throws. Returns the row's tallest height.
         /// </summary>
         internal int Load(IBitmapCatalog rr, int parts, Rectangle[] rects, ref int first)
         {
            RectIndex = first;
            Options = (ItemOptions)rr.GetCount();
            CellSize = new Size(rr.GetCount(), rr.GetCount());
            Bounds = ReadRectangle(rr);

            int x = 0, top = 0;
            string[] vals = rr.GetDescription().Split(',');
            CultureInfo ci = CultureInfo.InvariantCulture;

            for(int i = 0; i < kPartCount; ++i)
            {
               int width = int.Parse(vals[i * 2], ci);
               int height = int.Parse(vals[i * 2 + 1], ci);
               rects[first] = new Rectangle(x, parts, width, height);
               x += width;
               top = Math.Max(top, height);
               ++first;
            }
            return top;
         }

         /// <summary>
         /// Draws the top and bottom rows, fills the interior with external, then the left and
         /// right side strips, and finally shrinks rect by Bounds for the caller.
         /// </summary>
         internal void Paint(Graphics gfx, ref Rectangle rect, Color external)
         {
            ImageAttributes attribs;

            // Only the color the shared attributes were built for can reuse them; any other color
            // gets temporary attributes, disposed at the end.
            if(external == Owner.fTintColor)
            {// standard color scheme
               attribs = Owner.fImageAttributes;
            }
            else
            {
               attribs = NewTintAttributes(external);
            }

            Size pos, one, two, four;
            Rectangle bounds;
            SolidBrush brush;
            int width, height, border, stretch;

            // pos and one receive the top-left and top-right corner sizes, two and four the
            // bottom-left and bottom-right ones; the bottom row is aligned to rect.Bottom.
            Draw(gfx, rect, this.RectIndex, 0, attribs, out pos, out one);
            Draw(gfx, rect, this.RectIndex + 5, ItemAlignment.End, attribs, out two, out four);

            brush = new SolidBrush(external);

            // The fill is inset by the smaller corner on each edge; e.g. corners 4x6, 5x6, 4x7 and
            // 5x7 on (0,0,100,30) fill (4,6,91,17).
            width = Math.Min(pos.Width, two.Width);
            height = Math.Min(pos.Height, one.Height);
            border = Math.Min(one.Width, four.Width);
            stretch = Math.Min(two.Height, four.Height);
            gfx.FillRectangle(brush, rect.X + width, rect.Y + height, rect.Width - width - border, rect.Height - height - stretch);
            brush.Dispose();

            // The left side spans between the left corners; the right side below spans between the
            // right corners and is anchored at rect.Right by Start.
            bounds = new Rectangle(rect.X, rect.Y + pos.Height, rect.Width, rect.Height - pos.Height - two.Height);
            Draw(gfx, bounds, this.RectIndex + 3, 0, attribs);

            bounds = new Rectangle(rect.X, rect.Y + one.Height, rect.Width, rect.Height - one.Height - four.Height);
            Draw(gfx, bounds, this.RectIndex + 4, ItemAlignment.Start, attribs);

            if(external != Owner.fTintColor)
            {
               attribs.Dispose();
            }

            ShrinkRect(ref rect, ref this.Bounds, BorderSides.All);
         }

         /// <summary>
         /// Disposes and clears both caches, so the next Draw rebuilds them with the current
         /// attributes.
         /// </summary>
         internal void ReleaseImages()
         {
            if(StartImage != null)
            {
               StartImage.Dispose();
               StartImage = null;
            }
            if(EndImage != null)
            {
               EndImage.Dispose();
               EndImage = null;
            }
         }

         /// <summary>
         /// Draws one edge row: the left corner at rect.X, the right corner with its right edge at
         /// rect.Right and, only with Tiled, the middle cell stretched over the gap. With End the
         /// row's bottom sits at rect.Bottom.
         /// </summary>
         private void Draw(Graphics gfx, Rectangle rect, int index, ItemAlignment align, ImageAttributes attribs, out Size one, out Size two)
         {
            int left;
            int right;
            int top;

            left = rect.X;
            if((align & ItemAlignment.End) != 0)
            {
               top = rect.Bottom;
            }
            else
            {
               top = rect.Y;
            }
            right = rect.Right;

            one = DrawCell(gfx, left, top, -1, -1, index, align, attribs);
            two = DrawCell(gfx, right, top, -1, -1, index + 2, align | ItemAlignment.Start, attribs);

            left += one.Width;
            right -= two.Width;

            if((Options & ItemOptions.Tiled) != 0)
            {
               DrawCell(gfx, left, top, right - left, -1, index + 1, align, attribs);
            }
         }

         /// <summary>
         /// Repeats a cell downward from top. It always draws once and stops after the copy that
         /// reaches bottom, so the last copy can overrun; e.g. height 6 from 0 to 20 draws at 0, 6,
         /// 12 and 18.
         /// </summary>
         private void DrawTiled(Graphics gfx, int index, int left, int top, int bottom, ItemAlignment align, ImageAttributes attribs)
         {
            Size piece = DrawCell(gfx, left, top, -1, -1, index, align, attribs);
            top += piece.Height;

            while(top < bottom)
            {
               DrawCell(gfx, left, top, -1, -1, index, align, attribs);
               top += piece.Height;
            }
         }

         /// <summary>
         /// Draws a vertical side strip anchored at rect.Right for Start, otherwise at rect.X.
         /// Centered stretches one cell over the full height, and without Highlighted the cell is
         /// tiled directly. With Highlighted a 200-pixel strip is tiled once into a bitmap and
         /// reused.
         /// </summary>
         private void Draw(Graphics gfx, Rectangle rect, int index, ItemAlignment align, ImageAttributes attribs)
         {
            int left;
            int top;
            Bitmap cached = null;
            Graphics temp;

            if((align & ItemAlignment.Start) != 0)
            {
               left = rect.Right;
            }
            else
            {
               left = rect.X;
            }
            top = rect.Y;

            if((Options & ItemOptions.Centered) != 0)
            {// stretch a single piece
               DrawCell(gfx, left, top, -1, rect.Height, index, align, attribs);
               return;
            }

            if((Options & ItemOptions.Highlighted) == 0)
            {
               DrawTiled(gfx, index, left, top, rect.Bottom, align, attribs);
               return;
            }

            // A cache is built while StartImage is still null. Paint draws the left side first, so
            // the left call fills EndImage and the right call then fills StartImage.
            if(StartImage == null)
            {// create tile cache
               cached = new Bitmap(Owner.fRects[index].Width, kCacheHeight);
               temp = Graphics.FromImage(cached);
               // The strip is tiled with no alignment at 0,0, so for Start the unscaled draw must
               // shift left by the strip width here.
               DrawTiled(temp, index, 0, 0, kCacheHeight, 0, attribs);
               temp.Dispose();

               if((align & ItemAlignment.Start) != 0)
               {
                  StartImage = cached;
                  left -= cached.Width;
               }
               else
               {
                  EndImage = cached;
               }
            }
            else if((align & ItemAlignment.Start) != 0)
            {
               cached = StartImage;
               left -= cached.Width;
            }
            else
            {
               cached = EndImage;
            }

            // Whole strips are drawn while more than 200 pixels remain, then the rest is drawn
            // from the strip's top, clipped at rect.Bottom. Example: Y 10 and Bottom 460 draws at
            // 10 and 210, then 50 pixels at 410.
            for(; top < rect.Bottom - kCacheHeight; top += cached.Height)
            {
               gfx.DrawImageUnscaled(cached, left, top);
            }
            // clip against bottom
            gfx.DrawImage(cached, new Rectangle(left, top, cached.Width, rect.Bottom - top), 0, 0, cached.Width, rect.Bottom - top, GraphicsUnit.Pixel);
         }

         /// <summary>
         /// -1 for width or height means the cell's natural size. Start makes x the right edge and
         /// End makes y the bottom edge, both by the natural size. The tinted mask goes first and
         /// the untinted border over it. The return is the natural size, not the drawn one.
         /// </summary>
         private Size DrawCell(Graphics gfx, int x, int y, int width, int height, int index, ItemAlignment align, ImageAttributes attribs)
         {
            Rectangle source = Owner.fRects[index];
            int left, bottom;

            left = source.Width;
            bottom = source.Height;

            if(width == -1)
            {
               width = left;
            }
            if(height == -1)
            {
               height = bottom;
            }

            if((align & ItemAlignment.Start) != 0)
            {
               x -= left;
            }
            if((align & ItemAlignment.End) != 0)
            {
               y -= bottom;
            }

            Rectangle dest = new Rectangle(x, y, width, height);

            gfx.DrawImage(Owner.fMask, dest, source.X, source.Y, left, bottom, GraphicsUnit.Pixel, attribs);
            gfx.DrawImage(Owner.fBorder, dest, source.X, source.Y, left, bottom, GraphicsUnit.Pixel);

            return new Size(left, bottom);
         }
      }

      /// <summary>
      /// Per-part options read by Load: Tiled enables the middle cell of edge rows, Centered
      /// stretches side cells and Highlighted enables the side-strip cache.
      /// </summary>
      [Flags]
      internal enum ItemOptions
      {
         Tiled = 0x0001,
         Centered = 0x0002,
         Flipped = 0x0004,
         Highlighted = 0x0008,
      }

      internal enum ItemPhase
      {
         Primary = 0,
         Secondary = 1,
         Tertiary = 2,
      }

      /// <summary>
      /// Expanded makes the work area frame reach up around the active item's header and insets the
      /// current header inside it.
      /// </summary>
      [Flags]
      internal enum BarOptions
      {
         Expanded = 0x0001,
      }

      /// <summary>
      /// Start anchors a cell by its right edge, End by its bottom edge.
      /// </summary>
      [Flags]
      internal enum ItemAlignment
      {
         Start = 0x0001,
         End = 0x0002,
      }
      #endregion nested types
   }
}
