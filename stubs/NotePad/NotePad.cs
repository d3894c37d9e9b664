// Stands in for Windows Notepad (NotePad.EXE), which the program starts to show a finished text
// report (ReportOptions.vb: Shell("NotePad.EXE """ & FileName & """") then AppActivate). It shows
// the named text file in a window, in a fixed-width font so the report's columns line up, the
// way Notepad opens a file named on its command line.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

static class NotePad
{
    [STAThread]
    static void Main(string[] args)
    {
        Application.EnableVisualStyles();
        string path = string.Join(" ", args).Trim().Trim('"');
        string text = "";
        string title = "Untitled";
        if (path != "")
        {
            title = Path.GetFileName(path);
            if (File.Exists(path))
                text = File.ReadAllText(path);
            else
                MessageBox.Show("Cannot find the " + path + " file.", "Notepad", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
        var box = new TextBox
        {
            Multiline = true,
            ScrollBars = ScrollBars.Both,
            WordWrap = false,
            Dock = DockStyle.Fill,
            Font = new Font(FontFamily.GenericMonospace, 10f),
            Text = text,
        };
        box.Select(0, 0);
        var form = new Form
        {
            Text = title + " - Notepad",
            Size = new Size(900, 650),
            StartPosition = FormStartPosition.CenterScreen,
        };
        form.Controls.Add(box);
        Application.Run(form);
    }
}
