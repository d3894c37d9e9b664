using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.CompilerServices;
using System.Windows.Forms;


namespace System.Runtime.CompilerServices
{
    internal class ExtensionAttribute : Attribute
    {
        public ExtensionAttribute()
        {
        }
    }
}

namespace SysaVo.WinForms.Internal
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface | AttributeTargets.Struct)]
    [Conditional("NEVER")]
    internal sealed class ControlMarkerAttribute : Attribute
    {
        /// <summary>
        /// The Conditional attribute means uses of this attribute are left out of compiled output
        /// unless NEVER is defined.
        /// </summary>
        private bool primary = true;

        private bool secondary = true;

        private bool tertiary = false;

        private string label;

        public bool GetPrimary()
        {
            return this.primary;
        }

        public void SetPrimary(bool value)
        {
            this.primary = value;
        }

        public bool GetSecondary()
        {
            return this.secondary;
        }

        public void SetSecondary(bool value)
        {
            this.secondary = value;
        }

        public bool GetTertiary()
        {
            return this.tertiary;
        }

        public void SetTertiary(bool value)
        {
            this.tertiary = value;
        }

        public string GetLabel()
        {
            return this.label;
        }

        public void SetLabel(string value)
        {
            this.label = value;
        }

        public ControlMarkerAttribute()
        {
            this.SetPrimary(true);
            this.SetSecondary(true);
        }
    }
}

namespace SysaVo.WinForms.Internal.UI
{
    //
    // Summary:
    //     Provides utility methods for controlling the style of standard controls and dialogs.
    public struct ControlStyleUtils
    {
        /// <summary>
        /// -1 means not yet read. Any other value is the cached horizontal DPI.
        /// </summary>
        private static int dpi = -1;

        private static Font uiFont;

        private static MouseEventHandler buttonMouseDownHandler;

        private static MouseEventHandler buttonMouseUpHandler;

        internal static float GetBrightness(Color color)
        {
            return color.GetBrightness();
        }

        internal static Color FromArgbValues(int alpha, int red, int green, int blue)
        {
            return Color.FromArgb(alpha, red, green, blue);
        }

        /// <summary>
        /// Returns shades at 7/8 and 6/8 of each channel. Alpha is kept unchanged.
        /// </summary>
        internal static void ComputeDarkShades(Color color, out Color dark, out Color darker)
        {
            // Adding 1 before scaling lets a full 255 channel keep its scale cleanly. 256*7/8 =
            // 224 and 256*6/8 = 192. A zero channel stays 0, since 1*7/8 truncates to 0.
            int red = color.R + 1;
            int green = color.G + 1;
            int blue = color.B + 1;
            dark = ControlStyleUtils.FromArgbValues(color.A, red * 7 / 8, green * 7 / 8, blue * 7 / 8);
            darker = ControlStyleUtils.FromArgbValues(color.A, red * 6 / 8, green * 6 / 8, blue * 6 / 8);
        }

        internal static void ComputeLightShades(Color color, out Color light, out Color lighter)
        {
            int r = color.R;
            int g = color.G;
            int b = color.B;
            // Brightening can push a channel past 255, so each result is clamped. 240*10/8 = 300
            // clamps to 255. A zero channel stays 0, so pure black cannot be lightened.
            light = ControlStyleUtils.FromArgbValues(color.A, Math.Min(255, 9 * r / 8), Math.Min(255, 9 * g / 8), Math.Min(255, 9 * b / 8));
            lighter = ControlStyleUtils.FromArgbValues(color.A, Math.Min(255, 10 * r / 8), Math.Min(255, 10 * g / 8), Math.Min(255, 10 * b / 8));
        }

        internal static void ComputeShadePalette(Color color, out Color dark, out Color darker, out Color light, out Color lighter)
        {
            ControlStyleUtils.ComputeDarkShades(color, out dark, out darker);
            ControlStyleUtils.ComputeLightShades(color, out light, out lighter);
        }

        //
        // Summary:
        //     Gets the highlight color.
        public static Color HighlightColor
        {
            get
            {
                return Color.FromArgb(49, 106, 197);
            }
        }

        //
        // Summary:
        //     Gets the link color.
        public static Color LinkColor
        {
            get
            {
                return ControlStyleUtils.HighlightColor;
            }
        }

        //
        // Summary:
        //     Gets the message color.
        public static Color MessageColor
        {
            get
            {
                return ControlStyleUtils.HighlightColor;
            }
        }

        //
        // Summary:
        //     Gets the user interface font to use with controls.
        //
        // Returns:
        //     Segoe UI, sans-serif, 8.25pt.
        public static Font UIFont
        {
            get
            {
                if (ControlStyleUtils.uiFont == null)
                {
                    // The font is created lazily once and shared by every styled control. It must
                    // not be disposed by any control that uses it.
                    ControlStyleUtils.uiFont = new Font("Segoe UI, sans-serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point);
                }

                return ControlStyleUtils.uiFont;
            }
        }

        //
        // Summary:
        //     Gets the border color of controls in an inactive state.
        public static Color BorderInactiveColor
        {
            get
            {
                return SystemColors.Control;
            }
        }

        //
        // Summary:
        //     Gets the border color of controls in an hover state.
        public static Color BorderHoverColor
        {
            get
            {
                Color dark;
                Color darker;
                Color light;
                Color lighter;
                // Only the lighter of the near shades of ControlDark is used. The other shades are
                // computed and then discarded.
                ControlStyleUtils.ComputeShadePalette(SystemColors.ControlDark, out dark, out darker, out light, out lighter);
                return light;
            }
        }

        //
        // Summary:
        //     Gets the border highlight color of controls.
        public static Color BorderHighlightColor
        {
            get
            {
                return ControlStyleUtils.ApplyAlphaToColor(ControlStyleUtils.HighlightColor, 158);
            }
        }

        //
        // Summary:
        //     Gets the background highlight color of controls.
        public static Color HighlightBackgroundColor
        {
            get
            {
                return ControlStyleUtils.ApplyAlphaToColor(ControlStyleUtils.HighlightColor, 64);
            }
        }

        private static MouseEventHandler ButtonMouseDown
        {
            get
            {
                if (ControlStyleUtils.buttonMouseDownHandler == null)
                {
                    ControlStyleUtils.buttonMouseDownHandler = ControlStyleUtils.OnButtonMouseDown;
                }

                return ControlStyleUtils.buttonMouseDownHandler;
            }
        }

        private static MouseEventHandler ButtonMouseUp
        {
            get
            {
                if (ControlStyleUtils.buttonMouseUpHandler == null)
                {
                    ControlStyleUtils.buttonMouseUpHandler = ControlStyleUtils.OnButtonMouseUp;
                }

                return ControlStyleUtils.buttonMouseUpHandler;
            }
        }

        public static Color ApplyAlphaToColor(Color color, int alpha)
        {
            // Blends the color over white by alpha instead of setting a real alpha channel, so the
            // result is always opaque. alpha runs 0 to 255. At 255 the color is unchanged, at 0 it
            // is pure white. For the highlight (49,106,197) at 64, red becomes 49*64/255 + 191 =
            // 12 + 191 = 203.
            return Color.FromArgb(color.R * alpha / 255 + 255 - alpha, color.G * alpha / 255 + 255 - alpha, color.B * alpha / 255 + 255 -alpha);
        }

        public static int LogicalToPhysical(int n)
        {
            // The screen DPI is read once and cached for the life of the process. A later DPI
            // change is not picked up. -1 marks it as not yet read.
            if (ControlStyleUtils.dpi < 0)
            {
                Graphics graphics = Graphics.FromHwnd(IntPtr.Zero);
                ControlStyleUtils.dpi = (int)graphics.DpiX;
                graphics.Dispose();
            }

            // The product is formed in int before widening to long, so the long cast does not
            // guard against overflow. Inputs must stay small enough that n times dpi fits in an
            // int.
            long scaled = (long)(n * ControlStyleUtils.dpi);
            // Scales from the 96 DPI baseline with integer division, truncating toward zero. At
            // 144 DPI, 23 becomes 23*144/96 = 34.
            return (int)(scaled / 96L);
        }

        public static Size LogicalToPhysical(Size size)
        {
            return new Size(ControlStyleUtils.LogicalToPhysical(size.Width), ControlStyleUtils.LogicalToPhysical(size.Height));
        }

        public static Brush CreateBackgroundBrush(Rectangle clientArea, bool useGradient)
        {
            Brush brush;
            if (!useGradient)
            {
                brush = SystemBrushes.Control;
            }
            else
            {
                Color controlLight = SystemColors.ControlLight;
                // Moves each channel four fifths of the way toward white for the gradient's start
                // color. A channel of 200 becomes 200 + 55*4/5 = 244.
                Color startColor = Color.FromArgb(controlLight.R + (255 - controlLight.R) * 4 / 5, controlLight.G + (255 - controlLight.G) * 4 / 5, controlLight.B + (255 - controlLight.B) * 4 / 5);
                // A new brush is created here, but the non-gradient branch returns a shared system
                // brush. Callers must not dispose the returned brush unless useGradient was true.
                brush = new LinearGradientBrush(clientArea, startColor, controlLight, LinearGradientMode.Horizontal);
            }

            return brush;
        }

        public static void DrawGrayScaleImage(Graphics g, Image image, Rectangle r)
        {
            // The first three rows weight red, green and blue at 0.3, 0.59 and 0.11 into every
            // output channel, so each pixel becomes its luminance in gray. The alpha row and the
            // translation row are identity.
            float[][] array = new float[6][];
            array[0] = new float[] { 0.3f, 0.3f, 0.3f, 0f, 0f };
            array[1] = new float[] { 0.59f, 0.59f, 0.59f, 0f, 0f };
            array[2] = new float[] { 0.11f, 0.11f, 0.11f, 0f, 0f };
            // GDI+ reads only the first five columns of each row, so the sixth column of these
            // rows has no effect.
            array[3] = new float[6];
            array[3][3] = 1f;
            array[4] = new float[6];
            array[4][4] = 1f;
            array[5] = new float[6];
            array[5][5] = 1f;
            ColorMatrix colorMatrix = new ColorMatrix(array);
            ImageAttributes imageAttributes = new ImageAttributes();
            imageAttributes.SetColorMatrix(colorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
            g.DrawImage(image, r, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, imageAttributes.Attributes);
            imageAttributes.Dispose();
        }

        private static void ApplyBaseButtonStyle(Button button)
        {
            ControlStyleUtils.ApplyStandardControlStyles(button, true);
            // Handlers are detached first so that styling a button more than once never stacks
            // duplicate handlers. The shared cached delegates make the -= match the earlier +=.
            button.MouseDown -= ControlStyleUtils.ButtonMouseDown;
            button.MouseUp -= ControlStyleUtils.ButtonMouseUp;
            // Only flat buttons honor FlatAppearance, so this must be set for the border and back
            // colors below to show.
            button.FlatStyle = FlatStyle.Flat;
            button.BackColor = SystemColors.Control;
            button.FlatAppearance.BorderSize = 1;
            button.FlatAppearance.BorderColor = ControlStyleUtils.BorderHoverColor;
        }

        private static void ApplyStandardButtonStyle(Button button)
        {
            ControlStyleUtils.ApplyBaseButtonStyle(button);
            button.FlatAppearance.MouseDownBackColor = ControlStyleUtils.HighlightBackgroundColor;
            // Hover uses the plain control color, so hovering gives no visible change. Only the
            // press shows the highlight.
            button.FlatAppearance.MouseOverBackColor = ControlStyleUtils.BorderInactiveColor;
            button.FlatAppearance.CheckedBackColor = ControlStyleUtils.HighlightBackgroundColor;
            button.MouseDown += ControlStyleUtils.ButtonMouseDown;
            button.MouseUp += ControlStyleUtils.ButtonMouseUp;
        }

        private static void ApplyCheckedButtonStyle(Button button)
        {
            ControlStyleUtils.ApplyBaseButtonStyle(button);
            // A checked button gets no mouse handlers, because the base style has already detached
            // them. Its border therefore stays on the hover color while pressed.
            button.BackColor = ControlStyleUtils.HighlightBackgroundColor;
        }

        //
        // Summary:
        //     Applies a specific set of button styles.
        //
        // Parameters:
        //   button:
        //     The button to apply the styles to.
        //
        //   style:
        //     The style to apply.
        public static void ApplyButtonStyles(Button button, ButtonStyles style)
        {
            switch (style)
            {
            case ButtonStyles.Standard:
                ControlStyleUtils.ApplyStandardButtonStyle(button);
                break;
            case ButtonStyles.Checked:
                ControlStyleUtils.ApplyCheckedButtonStyle(button);
                break;
            }
        }

        //
        // Summary:
        //     Applies standard textbox styles to a given textbox.
        //
        // Parameters:
        //   textbox:
        //     The textbox to apply the styles to.
        public static void ApplyTextBoxStyles(TextBox textbox)
        {
            ControlStyleUtils.ApplyStandardControlStyles(textbox, false);
            // A text box deliberately set to no border keeps that setting. Any other border
            // becomes a single flat line.
            if (textbox.BorderStyle != BorderStyle.None)
            {
                textbox.BorderStyle = BorderStyle.FixedSingle;
            }
        }

        //
        // Summary:
        //     Applies standard control styles to the given control.
        //
        // Parameters:
        //   control:
        //     The control to apply standard control styles to.
        //
        //   applyToChildren:
        //     Whether or not to apply styles to the children of this control.
        public static void ApplyStandardControlStyles(Control control, bool applyToChildren)
        {
            control.Font = ControlStyleUtils.UIFont;
            if (applyToChildren)
            {
                // Recursion stops at text boxes and buttons. Their own children, if any, are not
                // visited.
                IEnumerator enumerator = control.Controls.GetEnumerator();
                try
                {
                    while (enumerator.MoveNext())
                    {
                        Control child = (Control)enumerator.Current;
                        TextBox textBox = child as TextBox;
                        Button button;
                        if (textBox == null)
                        {
                            button = (child as Button);
                            if (button == null)
                            {
                                ControlStyleUtils.ApplyStandardControlStyles(child, true);
                            }
                            else
                            {
                                ControlStyleUtils.ApplyButtonStyles(button, ButtonStyles.Standard);
                            }
                        }
                        else
                        {
                            ControlStyleUtils.ApplyTextBoxStyles(textBox);
                        }
                    }
                }
                finally
                {
                    IDisposable disposable = enumerator as IDisposable;
                    if (disposable != null)
                    {
                        disposable.Dispose();
                    }
                }
            }
        }

        private static void OnButtonMouseDown(object sender, MouseEventArgs e)
        {
            Button button = (Button)sender;
            button.FlatAppearance.BorderColor = ControlStyleUtils.BorderHighlightColor;
        }

        private static void OnButtonMouseUp(object sender, MouseEventArgs e)
        {
            Button button = (Button)sender;
            button.FlatAppearance.BorderColor = ControlStyleUtils.BorderHoverColor;
        }
    }

    //
    // Summary:
    //     Defines an item for a drop down button to contain.
    public class DropDownButtonItem : Control
    {
        //
        // Summary:
        //     Delegate used to paint an item in a dropdown button.
        //
        // Parameters:
        //   e:
        //     The event args passed by the user paint event handler.
        public delegate void CustomDropDownButtonItemPaintDelegate(PaintEventArgs e);

        private bool hovered = false;

        private Image image;

        //
        // Summary:
        //     Paint event handler to paint the drop down button.
        public DropDownButtonItem.CustomDropDownButtonItemPaintDelegate OwnerPaint;

        private object itemValue;

        //
        // Summary:
        //     Gets or sets the associated value for the drop down option.
        public object Value
        {
            get
            {
                return this.itemValue;
            }
            set
            {
                this.itemValue = value;
            }
        }

        //
        // Summary:
        //     Gets or sets the associated image for the drop down option.
        public Image Image
        {
            get
            {
                return this.image;
            }
            set
            {
                this.image = value;
                this.UpdateSize();
            }
        }

        //
        // Summary:
        //     Gets or sets the associated text for the drop down option.
        public string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
                base.Text = value;
                this.UpdateSize();
            }
        }

        //
        // Summary:
        //     Whether or not the option is hovered.
        internal bool Hovered
        {
            get
            {
                return this.hovered;
            }
            set
            {
                this.hovered = value;
                base.Invalidate();
            }
        }

        //
        // Summary:
        //     Initializes a new instance of the DropDownButtonItem class.
        public DropDownButtonItem(DropDownButtonOption value)
        {
            this.Value = value.Value;
            this.Image = value.Image;
            this.Text = value.Text;
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.MouseMove event.
        //
        // Parameters:
        //   e:
        //     A System.Windows.Forms.MouseEventArgs that contains the event data.
        protected override void OnMouseMove(MouseEventArgs e)
        {
            // The check avoids calling Invalidate, through the Hovered setter, on every mouse
            // move. Base MouseMove handlers are not raised here.
            if (!this.Hovered)
            {
                this.Hovered = true;
            }
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.MouseLeave event.
        //
        // Parameters:
        //   e:
        //     A System.EventArgs that contains the event data.
        protected override void OnMouseLeave(EventArgs e)
        {
            if (this.Hovered)
            {
                this.Hovered = false;
            }

            base.OnMouseLeave(e);
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.Paint event.
        //
        // Parameters:
        //   e:
        //     A System.Windows.Forms.PaintEventArgs that contains the event data.
        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics graphics = e.Graphics;

            // Draw background.
            if (this.Hovered)
            {
                graphics.Clear(MenuColors.MenuBackHighlighted);
            }
            else
            {
                graphics.Clear(MenuColors.MenuBackNotSelected);
            }

            // Draw border.
            if (Hovered)
            {
                using (Pen pen = new Pen(MenuColors.MenuBorderHighlighted))
                {
                    // The clip rectangle can be just the invalidated part, so the border is drawn
                    // around that region rather than the whole item. The decrements keep the right
                    // and bottom edges inside it.
                    Rectangle clipRectangle = e.ClipRectangle;
                    clipRectangle.Height--;
                    clipRectangle.Width--;
                    graphics.DrawRectangle(pen, clipRectangle);
                }
            }

            if (this.OwnerPaint != null)
            {
                // Custom painting replaces the image and text, but the background and hover border
                // above are still drawn first.
                this.OwnerPaint(e);
                return;
            }

            // Paint image.
            int x = 4;
            if (image != null)
            {
                int y = 4;
                if (Height > image.Height)
                {
                    // The image is centered vertically only when it fits. Otherwise it is pinned 4
                    // pixels from the top.
                    y = Height / 2 - image.Height / 2;
                }

                graphics.DrawImage(image, x, y);
                x += image.Width;

                if (!string.IsNullOrEmpty(Text))
                {
                    // When there is text, a 12 pixel gap, a separator line and a further 8 pixel
                    // gap follow the image, 20 pixels in all, which matches the 20 added in
                    // UpdateWidth.
                    x += 12;
                    graphics.DrawLine(SystemPens.ControlText, new Point(x, 4), new Point(x, Height - 4));
                    x += 8;
                }
            }

            if (!string.IsNullOrEmpty(Text))
            {
                SizeF sizeF = graphics.MeasureString(Text, ControlStyleUtils.UIFont);
                graphics.DrawString(Text, ControlStyleUtils.UIFont, SystemBrushes.ControlText, new RectangleF(new PointF((float)x, Height / 2 - sizeF.Height / 2f), sizeF));
            }
        }

        //
        // Summary:
        //     Sets the size of the option to the physical element size.
        private void UpdateSize()
        {
            Graphics graphics;
            // The graphics object doubles as the "has text" flag, so UpdateWidth and UpdateHeight
            // measure text only when it is non-null. The 1x1 bitmap exists only to get something
            // that can measure.
            if (string.IsNullOrEmpty(Text))
            {
                graphics = null;
            }
            else
            {
                Image image = new Bitmap(1, 1);
                graphics = Graphics.FromImage(image);
            }

            this.UpdateWidth(graphics);
            this.UpdateHeight(graphics);
        }

        //
        // Summary:
        //     Sets the height of the option element based on the image and the text measurement.
        //
        // Parameters:
        //   gr:
        //     The graphics object to use to measure the text.
        private void UpdateHeight(Graphics gr)
        {
            int imageHeight;
            if (image != null)
            {
                imageHeight = 8 + image.Height;
            }
            else
            {
                imageHeight = 0;
            }

            int textHeight;
            if (gr != null)
            {
                SizeF sizeF = gr.MeasureString(Text, ControlStyleUtils.UIFont);
                textHeight = (int)sizeF.Height + 8;
            }
            else
            {
                textHeight = 0;
            }

            // With neither image nor text the height becomes 0. Otherwise there are 8 pixels of
            // padding around the taller of the two.
            Height = Math.Max(imageHeight, textHeight);
        }

        //
        // Summary:
        //     Sets the width of the option element based on the image and the text measurement.
        //
        // Parameters:
        //   gr:
        //     The graphics object to use to measure the text.
        private void UpdateWidth(Graphics gr)
        {
            Width = 4;
            Width = Width + (image != null ? image.Width : 0);
            if (gr == null)
            {
                Width += 8;
            }
            else
            {
                Width += 20;
                int width = Width;
                // Width measures with Font, but painting uses UIFont. The two match only if Font
                // is the UI font.
                SizeF sizeF = gr.MeasureString(Text, Font);
                Width = width + (int)sizeF.Width;
            }
        }
    }

    //
    // Summary:
    //     Defines a button to use as a drop down.
    public abstract class DropdownButton : Button
    {
        private bool dropDownOpen;
        private bool highlighted;
        private Color borderColor;
        private DropDownForm panel;
        private FormClosedEventHandler formClosedHandler;
        private bool alwaysPaintBorderAndArrow;
        private bool paintArrow;

        //
        // Summary:
        //     Fills the drop down panel.
        protected abstract void FillPanel();
        //
        // Summary:
        //     Draws the image of the dropdown.
        //
        // Parameters:
        //   g:
        //     The graphics object to draw.
        //
        //   drawingRect:
        //     The rectangle to draw into.
        //
        //   clipRectangle:
        //     The region to use for drawing.
        protected abstract void DrawInnerImage(Graphics g, Rectangle drawingRect, Rectangle clipRectangle);

        //
        // Summary:
        //     Gets the drop down panel.
        protected DropDownForm Panel
        {
            get
            {
                return this.panel;
            }
        }

        //
        // Summary:
        //     Gets or sets whether to draw the drop down arrow.
        protected bool PaintArrow
        {
            get
            {
                return this.paintArrow;
            }
            set
            {
                this.paintArrow = value;
            }
        }

        private FormClosedEventHandler OnFormClosed
        {
            get
            {
                if (this.formClosedHandler == null)
                {
                    // The delegate is cached so that the same instance can be removed with -=
                    // later. A new delegate each time would not match.
                    this.formClosedHandler = this.OnPanelClosed;
                }

                return this.formClosedHandler;
            }
        }

        //
        // Summary:
        //     Initializes a new instance of the DropdownButton class.
        public DropdownButton()
        {
            this.Text = string.Empty;
            ControlStyleUtils.ApplyButtonStyles(this, ButtonStyles.Standard);
            this.Width = 44;
            this.PaintArrow = true;
            this.AlwaysPaintBorderAndArrow = true;
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.Paint event.
        //
        // Parameters:
        //   pevent:
        //     A System.Windows.Forms.PaintEventArgs that contains the event data.
        protected override void OnPaint(PaintEventArgs pevent)
        {
            base.OnPaint(pevent);
            Graphics graphics = pevent.Graphics;
            if (this.PaintArrow)
            {
                if (this.AlwaysPaintBorderAndArrow || this.highlighted)
                {
                    // A small downward triangle about 6 pixels wide, placed near the right edge.
                    // These positions are measured from the right edge and assume the fixed 23
                    // pixel height.
                    Point[] points = new Point[]
                    {
                        new Point(this.Width - 11, 10),
                        new Point(this.Width - 5, 10),
                        new Point(this.Width - 9, 13)
                    };
                    graphics.FillPolygon(Enabled ? SystemBrushes.ControlText : SystemBrushes.GrayText, points);
                    if (this.highlighted)
                    {
                        Pen pen = new Pen(this.borderColor);
                        try
                        {
                            graphics.DrawRectangle(pen, new Rectangle(this.Width - 13, 4, 9, 14));
                        }
                        finally
                        {
                            if (pen != null)
                            {
                                pen.Dispose();
                            }
                        }
                    }
                }
            }
            
            // The inner image area leaves 18 pixels on the right for the arrow, plus the 5 pixel
            // left inset. A button narrower than 23 pixels gives it a zero or negative width.
            DrawInnerImage(graphics, new Rectangle(5, 4, this.Width - 23, 15), pevent.ClipRectangle);
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.MouseEnter event.
        //
        // Parameters:
        //   e:
        //     An System.EventArgs that contains the event data.
        protected override void OnMouseEnter(EventArgs e)
        {
            this.highlighted = true;
            this.borderColor = ControlStyleUtils.BorderHoverColor;
            this.FlatAppearance.BorderSize = 1;
            base.OnMouseEnter(e);
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.MouseLeave event.
        //
        // Parameters:
        //   e:
        //     An System.EventArgs that contains the event data.
        protected override void OnMouseLeave(EventArgs e)
        {
            // While the panel is open, the button stays highlighted after the mouse leaves.
            this.highlighted = this.dropDownOpen;
            if (!this.AlwaysPaintBorderAndArrow)
            {
                this.FlatAppearance.BorderSize = 0;
            }

            base.OnMouseLeave(e);
        }

        //
        // Summary:
        //     Sets the specified bounds of the System.Windows.Forms.Control.
        //
        // Parameters:
        //   x:
        //     The new System.Windows.Forms.Control.Left property value of the control.
        //
        //   y:
        //     The new System.Windows.Forms.Control.Top property value of the control.
        //
        //   width:
        //     The new System.Windows.Forms.Control.Width property value of the control.
        //
        //   height:
        //     The new System.Windows.Forms.Control.Height property value of the control.
        //
        //   specified:
        //     A bitwise combination of the System.Windows.Forms.BoundsSpecified values.
        protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
        {
            // Height is always forced to 23 whatever the caller asks for. The arrow and inner
            // image coordinates in OnPaint assume that height.
            base.SetBoundsCore(x, y, width, 23, specified);
        }

        //
        // Summary:
        //     Raises the System.Windows.Forms.Control.Click event.
        //
        // Parameters:
        //   e:
        //     A System.EventArgs that contains the event data.
        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            this.highlighted = true;
            this.dropDownOpen = true;
            this.borderColor = ControlStyleUtils.BorderHighlightColor;
            ControlStyleUtils.ApplyButtonStyles(this, ButtonStyles.Checked);
            // When the button itself sits inside a drop-down form, the new panel is registered as
            // that form's inner form, so nested drop-downs can be tracked.
            DropDownForm dropDownForm = this.FindForm() as DropDownForm;
            if (this.panel != null)
            {
                // The old panel's close handler is detached before disposing it, so that its close
                // event cannot reset this button's state after the new panel opens.
                this.panel.FormClosed -= OnFormClosed;
                this.panel.Dispose();
                this.panel = null;
            }

            this.panel = new DropDownForm();
            this.FillPanel();
            if (dropDownForm != null)
            {
                dropDownForm.InnerForm = this.panel;
            }

            // The panel opens directly beneath the button, in screen coordinates.
            this.panel.Location = base.PointToScreen(new Point(0, base.Height));
            this.panel.FormClosed += OnFormClosed;
            this.panel.Visible = true;
            this.panel.Focus();
        }

        //
        // Summary:
        //     Gets or sets whether to paint the border and arrow always or just on hover.
        public bool AlwaysPaintBorderAndArrow
        {
            get
            {
                return this.alwaysPaintBorderAndArrow;
            }
            set
            {
                this.alwaysPaintBorderAndArrow = value;
                // The border shows if the button is highlighted or the flag is on. Turning the
                // flag off while not hovered hides the border.
                this.FlatAppearance.BorderSize = ((this.highlighted || value) ? 1 : 0);
            }
        }

        //
        // Summary:
        //     Occurs when the form is closed.
        //
        // Parameters:
        //   sender:
        //     The generic sender object.
        //
        //   e:
        //     The event arguments.
        private void OnPanelClosed(object sender, FormClosedEventArgs e)
        {
            this.highlighted = false;
            this.dropDownOpen = false;
            this.borderColor = ControlStyleUtils.BorderHoverColor;
            // Restoring the standard style reattaches the press handlers that the checked style
            // had removed.
            ControlStyleUtils.ApplyButtonStyles(this, ButtonStyles.Standard);
            if (!this.AlwaysPaintBorderAndArrow)
            {
                this.FlatAppearance.BorderSize = 0;
            }
        }
    }
}
