using System;
using System.Drawing;
using System.Windows.Forms;
using DravoTec.WinForms;
using DravoTec.WinForms.CategBar;

namespace CategoryBarExample
{
	/// <summary>
	/// A window with a category bar docked at its left: three categories of a few items each.
	/// Clicking a category's header opens it (and closes the open one); the bar's events are
	/// printed to the console and shown in the window. An optional argument picks the bar's
	/// style (Standard, WinXP, Round).
	/// </summary>
	internal sealed class MainForm : Form
	{
		private static readonly string[][] Items =
		{
			new[] { "Pressure", "Temperature", "Flow rate" },
			new[] { "Remote A", "Remote B" },
			new[] { "Daily report", "Well report", "Export data", "Print" },
		};
		private static readonly string[] Titles = { "Readings", "Recorders", "Reports" };

		private readonly CategoryBar bar = new CategoryBar();
		private readonly Label status = new Label();

		public MainForm(CategoryBarStyle style)
		{
			Text = "Category bar";
			ClientSize = new Size(480, 360);

			bar.Style = style;
			for (int i = 0; i < Titles.Length; i++)
			{
				Category category = bar.Categories.Add();
				category.Text = Titles[i];
				CategoryList list = new CategoryList(category);
				list.Mode = CategoryListMode.ListView;
				list.ShowSelected = true;
				foreach (string text in Items[i])
					list.Items.Add().Text = text;
				category.Client = list;
			}
			bar.Dock = DockArea.Left;
			bar.Click += (sender, e) => Show(e.CategoryEvent + ": category '" + e.Category.Text + "'"
				+ (e.CategoryObject != null ? ", item '" + e.CategoryObject.Text + "'" : ""));
			bar.Resize += (sender, e) => Console.WriteLine("Resize: category '" + e.Category.Text + "'");

			status.Dock = DockStyle.Fill;
			status.TextAlign = ContentAlignment.MiddleCenter;
			status.Text = "Click a category header or an item.";
			Controls.Add(status);
			Controls.Add(bar);
		}

		private void Show(string text)
		{
			Console.WriteLine(text + " (selected index " + bar.SelectedIndex + ")");
			status.Text = text;
		}

		[STAThread]
		private static void Main(string[] args)
		{
			CategoryBarStyle style = CategoryBarStyle.WinXP;
			if (args.Length > 0)
				style = (CategoryBarStyle)Enum.Parse(typeof(CategoryBarStyle), args[0], true);
			Application.EnableVisualStyles();
			Application.Run(new MainForm(style));
		}
	}
}
