/*
 * Needs exactly five arguments. Converter reports its start-up status through the ref argument,
 * and that code is printed along with its text. The mode name is matched to a RESIZE_MODE value,
 * and the source is resized through _effects.Resize into a separate dest image. That image is
 * written as PNG before the using block disposes the Converter.
 */
using System;
using System.Drawing;
using ConverterDLL;

// Starts the library, prints what it reports, resizes one image file and shuts the library down.
static class Program
{
	static int Main(string[] args)
	{
		if (args.Length != 5)
		{
			Console.WriteLine("usage: ConverterExample SOURCE DEST.png WIDTH HEIGHT METHOD");
			Console.WriteLine("METHOD: " + string.Join(", ", Enum.GetNames(typeof(Converter.Effects.RESIZE_MODE))));
			return 1;
		}
		int error = 0;
		using (Converter converter = new Converter(ref error))
		{
			Console.WriteLine("init: " + error + " (" + converter.GetError(error) + ")");
			Console.WriteLine("formats: " + converter.NumberOfFormats());
			// The third argument makes Enum.Parse ignore case, so "resize_quick" matches
			// RESIZE_QUICK; a name that matches no value throws ArgumentException.
			Converter.Effects.RESIZE_MODE mode = (Converter.Effects.RESIZE_MODE)Enum.Parse(typeof(Converter.Effects.RESIZE_MODE), args[4], true);
			Image dest = null;
			// src is disposed as soon as Resize returns, but dest is still read and saved
			// afterwards.
			using (Image src = Image.FromFile(args[0]))
				error = converter._effects.Resize(src, ref dest, int.Parse(args[2]), int.Parse(args[3]), mode);
			Console.WriteLine("resize: " + error + " (" + converter.GetError(error) + ")");
			// A failed resize leaves dest null (the tests check this for a zero width), so exit
			// with 1 after printing the code.
			if (dest == null)
				return 1;
			dest.Save(args[1], System.Drawing.Imaging.ImageFormat.Png);
			Console.WriteLine("saved " + args[1] + ": " + dest.Width + "x" + dest.Height);
		}
		return 0;
	}
}
