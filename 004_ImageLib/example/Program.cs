/*
 * Chooses one BitmapFilters method from the first argument, using an exact, case-sensitive match.
 * Progress and Done are subscribed to console printers before the call, so all its events are
 * printed. The source file is opened before the name is checked, so a bad name still loads the
 * file before returning 1.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using ImageLib;

// Applies one automatic filter to an image file, printing its Progress and Done events.
static class Program
{
	static int Main(string[] args)
	{
		if (args.Length != 3)
		{
			Console.WriteLine("usage: ImageLibExample AutoLevels|AutoColors|AutoContrast|AutoWhiteBalance SOURCE DEST.png");
			return 1;
		}
		BitmapFilters filters = new BitmapFilters();
		filters.Progress += (name, percent) => Console.WriteLine("progress " + name + " " + percent.ToString("0.0") + "%");
		filters.Done += name => Console.WriteLine("done " + name);
		using (Bitmap src = new Bitmap(args[1]))
		{
			Bitmap result;
			switch (args[0])
			{
				case "AutoLevels": result = filters.AutoLevels(src); break;
				case "AutoColors": result = filters.AutoColors(src); break;
				case "AutoContrast": result = filters.AutoContrast(src); break;
				case "AutoWhiteBalance": result = filters.AutoWhiteBalance(src); break;
				// Returning from inside the using block still disposes src.
				default: Console.WriteLine("unknown filter " + args[0]); return 1;
			}
			// The returned bitmap is saved while src is still open.
			result.Save(args[2], ImageFormat.Png);
		}
		return 0;
	}
}
