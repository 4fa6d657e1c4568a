using System;
using System.Drawing;
using System.Windows.Forms;

// Shows an image file in an ImageBox filling the window, with the Mode and SizeMode to pick from
// the tool bar. ImageBox.Register gets the key from the IMAGEBOX_KEY environment variable; without
// the right key the control paints nothing.
static class Program
{
	[STAThread]
	static void Main(string[] args)
	{
		ImageBox.ImageBox.Register(Environment.GetEnvironmentVariable("IMAGEBOX_KEY"));
		Form form = new Form { Text = "ImageBox example", Size = new Size(800, 600) };
		ImageBox.ImageBox box = new ImageBox.ImageBox { Dock = DockStyle.Fill, ImagePosition = ImageBox.ImageBox.ImagePositionEnum.CenterBoth };
		ToolStripComboBox mode = new ToolStripComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
		ToolStripComboBox sizeMode = new ToolStripComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
		mode.Items.AddRange(Enum.GetNames(typeof(ImageBox.ImageBox.ImageBoxMode)));
		sizeMode.Items.AddRange(Enum.GetNames(typeof(ImageBox.ImageBox.SizeModeEnum)));
		mode.SelectedIndexChanged += (s, e) => box.Mode = (ImageBox.ImageBox.ImageBoxMode)mode.SelectedIndex;
		sizeMode.SelectedIndexChanged += (s, e) => box.SizeMode = (ImageBox.ImageBox.SizeModeEnum)sizeMode.SelectedIndex;
		ToolStrip bar = new ToolStrip(new ToolStripLabel("Mode"), mode, new ToolStripLabel("Size mode"), sizeMode);
		form.Controls.Add(box);
		form.Controls.Add(bar);
		if (args.Length > 0)
			box.Image = Image.FromFile(args[0]);
		mode.SelectedIndex = (int)ImageBox.ImageBox.ImageBoxMode.Pan;
		sizeMode.SelectedIndex = (int)ImageBox.ImageBox.SizeModeEnum.BestFit;
		Application.Run(form);
	}
}
