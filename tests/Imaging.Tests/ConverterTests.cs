/*
 * Checks the Converter wrapper: start-up defaults and shutdown, the format count, error texts, the
 * plugins path and every resize mode. Parallel runs are turned off for the whole assembly because
 * the state these tests touch is static, such as DefaultSaveParams, the format list and the
 * plugins path. Each test creates and disposes its own Converter.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;
using ConverterDLL;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ConverterTests
{
	/// <summary>
	/// Each pixel's colour is made from its position with different formulas per channel, so every
	/// resize filter weighs different values and gives its own result. Alpha is always 255.
	/// </summary>
	static Bitmap Detailed()
	{
		Bitmap b = new Bitmap(40, 30, PixelFormat.Format32bppArgb);
		for (int y = 0; y < b.Height; y++)
			for (int x = 0; x < b.Width; x++)
				b.SetPixel(x, y, Color.FromArgb(255, (x * 37 + y * 11) % 256, (x * x + y * 5) % 256, ((x ^ y) * 23) % 256));
		return b;
	}

	[Fact]
	public void StartSetsDefaultsAndDisposeShutsTheLibraryDown()
	{
		int err = -1;
		// Set to a wrong value first, so the check below proves that the constructor resets the
		// quality to 65.
		Converter.DefaultSaveParams.Quality = 10;
		Converter c = new Converter(ref err);
		Assert.Equal(0, err);
		Assert.Equal(65, Converter.DefaultSaveParams.Quality);
		Assert.Equal(Converter.TIFFCompression.NO_COMPRESSION, Converter.DefaultSaveParams.Compression);
		Assert.Equal(7, Converter.DefaultSaveParams.CompressionLevel);
		Assert.NotEqual(0, c.NumberOfFormats());
		// After Dispose the format count must fall to zero, which shows the library was shut down.
		c.Dispose();
		Assert.Equal(0, c.NumberOfFormats());
	}

	[Fact]
	public void NumberOfFormatsIsTheNumberOfCodecs()
	{
		int err = 0;
		// One format is expected for each image decoder the framework reports.
		using (Converter c = new Converter(ref err))
			Assert.Equal(ImageCodecInfo.GetImageDecoders().Length, c.NumberOfFormats());
	}

	[Fact]
	public void GetErrorGivesTextForEachCode()
	{
		int err = 0;
		using (Converter c = new Converter(ref err))
		{
			Image dest = null;
			// A width of zero must give a nonzero error code and leave dest null.
			int bad = c._effects.Resize(Detailed(), ref dest, 0, 10, Converter.Effects.RESIZE_MODE.RESIZE_QUICK);
			Assert.NotEqual(0, bad);
			Assert.Null(dest);
			Assert.Equal("No error", c.GetError(0));
			Assert.NotEqual("", c.GetError(bad));
			Assert.NotEqual(c.GetError(0), c.GetError(bad));
		}
	}

	[Fact]
	public void SetPluginsPathHandsThePathToTheLibrary()
	{
		Converter.SetPluginsPath("/opt/gfl/plugins");
		// The path is read back from the private static pluginsPath field by reflection, since it
		// has no public getter.
		FieldInfo path = typeof(Gfl).GetField("pluginsPath", BindingFlags.NonPublic | BindingFlags.Static);
		Assert.Equal("/opt/gfl/plugins", path.GetValue(null));
	}

	[Fact]
	public void ResizeGivesTheAskedSizeAndEachMethodItsOwnResult()
	{
		int err = 0;
		using (Converter c = new Converter(ref err))
		{
			HashSet<string> results = new HashSet<string>();
			// Every RESIZE_MODE value is tried on the same 40x30 pattern, resized to 25x17.
			foreach (Converter.Effects.RESIZE_MODE mode in Enum.GetValues(typeof(Converter.Effects.RESIZE_MODE)))
			{
				Image dest = null;
				Assert.Equal(0, c._effects.Resize(Detailed(), ref dest, 25, 17, mode));
				Assert.Equal(new Size(25, 17), dest.Size);
				Bitmap b = (Bitmap)dest;
				string pixels = "";
				for (int y = 0; y < b.Height; y++)
					for (int x = 0; x < b.Width; x++)
						pixels += b.GetPixel(x, y).ToArgb() + ",";
				results.Add(pixels);
			}
			// Eight distinct pixel strings mean that no two methods gave identical output.
			Assert.Equal(8, results.Count);
		}
	}

	[Fact]
	public void ResizeKeepsASingleColourAndThePixelOrder()
	{
		int err = 0;
		using (Converter c = new Converter(ref err))
		{
			Bitmap plain = new Bitmap(30, 20, PixelFormat.Format32bppArgb);
			using (Graphics g = Graphics.FromImage(plain))
				g.Clear(Color.FromArgb(255, 200, 100, 50));
			foreach (Converter.Effects.RESIZE_MODE mode in Enum.GetValues(typeof(Converter.Effects.RESIZE_MODE)))
			{
				Image dest = null;
				// Only every fifth column of row 4 is checked. A flat colour must come through
				// unchanged in every mode, including the smoothing ones.
				c._effects.Resize(plain, ref dest, 47, 9, mode);
				for (int x = 0; x < 47; x += 5)
					Assert.Equal(Color.FromArgb(255, 200, 100, 50), ((Bitmap)dest).GetPixel(x, 4));
			}

			// Enlarging red, blue by two with the quick method repeats each pixel.
			Bitmap pair = new Bitmap(2, 1, PixelFormat.Format32bppArgb);
			pair.SetPixel(0, 0, Color.Red);
			pair.SetPixel(1, 0, Color.Blue);
			Image big = null;
			// Output pixel i is centred at (i + 0.5) / 2 source pixels: 0.25, 0.75, 1.25 and 1.75.
			// The first two fall inside source pixel 0 and the last two inside pixel 1.
			c._effects.Resize(pair, ref big, 4, 1, Converter.Effects.RESIZE_MODE.RESIZE_QUICK);
			Color[] expected = { Color.Red, Color.Red, Color.Blue, Color.Blue };
			// The colours are compared as ToArgb values because a named Color such as Color.Red
			// does not equal the unnamed Color that GetPixel returns.
			for (int x = 0; x < 4; x++)
				Assert.Equal(expected[x].ToArgb(), ((Bitmap)big).GetPixel(x, 0).ToArgb());
		}
	}
}
