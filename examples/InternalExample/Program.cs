/*
 * Builds a demo window around one shared CommandCollection: a bordered panel paints a DataTemplate
 * read from drawing.xaml beside the executable, and a column on the right holds four captioned
 * controls. The level, shape and colour commands are registered in numbered ID blocks, and each
 * parent's sub-commands are linked to it by ID. Each control's change event, and the right-click
 * menu on the panel, reports through Report to the console and the status label. A menu choice
 * also writes the chosen number into the template's "Level" binding and invalidates the panel so
 * that Paint redraws it.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using SysaVo.WinForms;
using SysaVo.WinForms.Internal;
using SysaVo.WinForms.Internal.UI;
using SysaVo.WinForms.Internal.Vector;

namespace InternalExample
{
	/// <summary>
	/// One window with part 004's own controls: a XAML drawing, a command context menu on it, a
	/// command combo box, a command image picker, a drop-down image button and the time-span editor.
	/// </summary>
	internal sealed class MainForm : Form
	{
		/// <summary>
		/// Each parent takes the block's base ID and its children follow from base + 1, so Level 20
		/// gets 100 + 1 + 2 = 103 and the blocks of 100 cannot collide.
		/// </summary>
		private const int LevelMenu = 100;
		private const int ShapeGroup = 200;
		private const int ColorPicker = 300;

		/// <summary>
		/// The order here is shared: swatch i in the image list, colour command ColorPicker + 1 + i
		/// with ImageIndex i, and drop-down option i all mean the same colour.
		/// </summary>
		private static readonly Color[] Colors = { Color.Red, Color.Green, Color.Blue };

		private readonly CommandCollection commands = new CommandCollection();
		private readonly DataTemplate drawing;
		private readonly Panel drawingPanel = new Panel();
		private readonly Label status = new Label();

		public MainForm()
		{
			Text = "Part 004 controls";
			ClientSize = new Size(640, 400);

			ImageList images = new ImageList();
			foreach (Color color in Colors)
				images.Images.Add(Swatch(color));
			commands.Painter.Images = images;

			// Context menu: a command whose sub-commands set the drawing's bound level.
			Command levels = new Command(LevelMenu, "Level");
			commands.Add(levels);
			// OnLevelCommand parses the number back out of the command text, so each text must
			// stay "Level " followed by a number.
			int[] values = { 5, 10, 20 };
			for (int i = 0; i < values.Length; i++)
			{
				commands.Add(new Command(LevelMenu + 1 + i, "Level " + values[i]));
				levels.SubCommands.Add(LevelMenu + 1 + i);
			}

			// Combo box: a group of consecutive commands, the checked one selected.
			string[] shapes = { "Circle", "Square", "Triangle" };
			for (int i = 0; i < shapes.Length; i++)
			{
				Command shape = new Command(ShapeGroup + i, shapes[i]);
				shape.Style = i == 0 ? CommandStyles.GroupHead : CommandStyles.Group;
				// Only Square (i == 1) starts checked; Circle heads the group as its first
				// command.
				shape.Checked = i == 1;
				commands.Add(shape);
			}

			// Image picker: a command whose sub-commands show colour swatches.
			Command picker = new Command(ColorPicker, "Colour");
			commands.Add(picker);
			for (int i = 0; i < Colors.Length; i++)
			{
				Command color = new Command(ColorPicker + 1 + i, Colors[i].Name);
				color.ImageIndex = i;
				commands.Add(color);
				picker.SubCommands.Add(ColorPicker + 1 + i);
			}

			// ReadAllText throws if drawing.xaml is missing, so the window is never built. The
			// level starts as a float, the same type that OnLevelCommand later stores.
			drawing = new DataTemplate(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "drawing.xaml")), null);
			drawing.Bindings["Level"].Value = 10f;
			drawingPanel.SetBounds(10, 10, 360, 300);
			drawingPanel.BorderStyle = BorderStyle.FixedSingle;
			drawingPanel.Paint += OnDrawingPaint;
			drawingPanel.MouseUp += OnDrawingMouseUp;

			CommandComboBox combo = new CommandComboBox(commands);
			combo.DropDownStyle = ComboBoxStyle.DropDownList;
			// This passes the group head's index in the collection, not its ID; the handler below
			// casts SelectedItem to an int and reads it back as a command index.
			combo.ReadCommandInfo(-1, commands.GetCommandIndexFromID(ShapeGroup), -1);
			combo.SelectedIndexChanged += delegate
			{
				Report("combo box", commands.GetCommandFromIndex((int)combo.SelectedItem).Text);
			};

			CommandComboImage colorImage = new CommandComboImage(commands, commands.GetCommandIndexFromID(ColorPicker), 0);
			colorImage.SelectionChangeCommitted += delegate
			{
				Report("image picker", commands[colorImage.SelectedIndex].Text);
			};

			DropDownImageButton button = new DropDownImageButton();
			button.Width = 60;
			foreach (Color color in Colors)
			{
				DropDownButtonOption option = new DropDownButtonOption();
				option.Image = Swatch(color);
				option.Text = color.Name;
				option.Value = color;
				button.Items.Add(option);
			}
			// The start choice (Blue) is set before the handler is attached, so it is not
			// reported.
			button.SelectedIndex = 2;
			button.SelectedValueChanged += delegate { Report("drop-down button", button.SelectedValue); };

			TimeSpanEditUserControl timeSpan = new TimeSpanEditUserControl();
			// This is 1 day, 2 h, 3 min and 4 s, set before ValueChanged is hooked; Report would
			// show such a value as "1.02:03:04".
			timeSpan.Value = new TimeSpan(1, 2, 3, 4);
			timeSpan.ValueChanged += delegate { Report("time span", timeSpan.Value); };

			Control[] column = { combo, colorImage, button, timeSpan };
			string[] captions = { "CommandComboBox", "CommandComboImage", "DropDownImageButton", "TimeSpanEditUserControl" };
			for (int i = 0; i < column.Length; i++)
			{
				Label caption = new Label();
				caption.Text = captions[i];
				caption.SetBounds(390, 10 + i * 60, 200, 18);
				// Row i puts its caption at y = 10 + 60i and its control 20 px lower, so row 3
				// gives 190 and 210; the image button (i == 2) keeps its 60 px width.
				column[i].SetBounds(390, 30 + i * 60, i == 2 ? 60 : 200, 24);
				Controls.Add(caption);
				Controls.Add(column[i]);
			}

			status.SetBounds(10, 320, 620, 40);
			status.Text = "Right-click the drawing for the command menu.";
			Controls.Add(drawingPanel);
			Controls.Add(status);
		}

		private static Bitmap Swatch(Color color)
		{
			Bitmap bitmap = new Bitmap(16, 16);
			using (Graphics g = Graphics.FromImage(bitmap))
			{
				g.Clear(color);
				// The outline runs from 0 to 15, so it lands on the last pixel row and column of
				// the 16 × 16 bitmap.
				g.DrawRectangle(Pens.Black, 0, 0, 15, 15);
			}
			return bitmap;
		}

		private void OnDrawingPaint(object sender, PaintEventArgs e)
		{
			using (GraphicsEx gx = new GraphicsEx(e.Graphics, false))
				drawing.Paint(gx, new RectangleF(PointF.Empty, drawingPanel.ClientSize), 1f, DataTemplatePaintFlags.None);
		}

		private void OnDrawingMouseUp(object sender, MouseEventArgs e)
		{
			if (e.Button != MouseButtons.Right)
				return;
			ICommandUI ui = new CommandUI();
			// The menu opens at the click point in panel coordinates and lists the sub-commands of
			// the Level command; each choice is sent to OnLevelCommand.
			ui.ShowMenu(drawingPanel, e.Location, commands, commands[LevelMenu], OnLevelCommand, 0, null, null, null, null, null);
		}

		private void OnLevelCommand(object sender, CommandsEventArgs e)
		{
			Command chosen = commands[e.nID];
			Report("context menu", chosen.Text + " (command " + e.nID + ")");
			// "Level 20" minus its six-character prefix gives "20", which parses to 20f.
			drawing.Bindings["Level"].Value = float.Parse(chosen.Text.Substring("Level ".Length));
			// Without this, the new level would show only after some other repaint.
			drawingPanel.Invalidate();
		}

		private void Report(string source, object value)
		{
			string text = source + ": " + value;
			Console.WriteLine(text);
			status.Text = text;
		}

		[STAThread]
		private static void Main()
		{
			Application.EnableVisualStyles();
			Application.Run(new MainForm());
		}
	}
}
