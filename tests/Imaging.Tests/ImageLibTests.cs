/*
 * Checks the four automatic filters of BitmapFilters on 16x16 images built from a colour function
 * of the pixel index. It compares channel ranges, saturation, brightness spread and colour cast
 * before and after each filter. It also checks that each filter raises Progress under its own
 * name, with percentages that never fall and stay within 0..100, and raises Done exactly once.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using ImageLib;
using Xunit;

public class ImageLibTests
{
	/// <summary>A 16x16 image whose pixel i has the colour make(i).</summary>
	static Bitmap Make(Func<int, Color> make)
	{
		Bitmap b = new Bitmap(16, 16, PixelFormat.Format24bppRgb);
		// Index i sits at (i % 16, i / 16), row after row, so Pixels reads the colours back in the
		// order Make wrote them.
		for (int i = 0; i < 256; i++)
			b.SetPixel(i % 16, i / 16, make(i));
		return b;
	}

	static List<Color> Pixels(Bitmap b)
	{
		List<Color> list = new List<Color>();
		for (int i = 0; i < 256; i++)
			list.Add(b.GetPixel(i % 16, i / 16));
		return list;
	}

	[Fact]
	public void AutoLevelsStretchesEachChannelAndLeavesTheSourceAlone()
	{
		// The channels start in narrow bands, 60..100, 120..200 and 10..40, so each one must be
		// stretched separately to reach 0 and 255.
		Bitmap src = Make(i => Color.FromArgb(60 + i % 41, 120 + i % 81, 10 + i % 31));
		List<Color> before = Pixels(src);
		List<Color> after = Pixels(new BitmapFilters().AutoLevels(src));
		// Comparing the source with the colours read earlier makes the test fail if the filter
		// changed it in place.
		Assert.Equal(before, Pixels(src));
		foreach (Func<Color, int> channel in new Func<Color, int>[] { c => c.R, c => c.G, c => c.B })
		{
			Assert.Equal(0, after.Min(channel));
			Assert.Equal(255, after.Max(channel));
		}
	}

	[Fact]
	public void AutoContrastStretchesAllChannelsAlike()
	{
		// Each channel spans 61 levels, shifted by 10: red 80..140, green 90..150, blue 100..160.
		Bitmap src = Make(i => Color.FromArgb(80 + i % 61, 90 + i % 61, 100 + i % 61));
		List<Color> before = Pixels(src);
		List<Color> after = Pixels(new BitmapFilters().AutoContrast(src));
		// The same input level gives the same output level in every channel.
		Dictionary<int, int> map = new Dictionary<int, int>();
		for (int i = 0; i < 256; i++)
		{
			int[] inp = { before[i].R, before[i].G, before[i].B };
			int[] outp = { after[i].R, after[i].G, after[i].B };
			for (int c = 0; c < 3; c++)
			{
				if (map.ContainsKey(inp[c]))
					Assert.Equal(map[inp[c]], outp[c]);
				map[inp[c]] = outp[c];
			}
		}
		// With one mapping shared by all channels, the overall range 80..160 is stretched. Red's
		// lowest level reaches 0, blue's highest reaches 255, and red's top, input 140, stays
		// below 255.
		Assert.Equal(0, after.Min(c => c.R));
		Assert.Equal(255, after.Max(c => c.B));
		Assert.True(after.Max(c => c.R) < 255);
	}

	[Fact]
	public void AutoColorsSpreadsSaturationAndLightness()
	{
		// The channels sit within a few dozen levels of each other, so the source has little
		// saturation and a narrow brightness range.
		Bitmap src = Make(i => Color.FromArgb(110 + i % 20, 100 + i % 17, 95 + i % 13));
		List<Color> before = Pixels(src);
		List<Color> after = Pixels(new BitmapFilters().AutoColors(src));
		// The highest saturation must rise by more than 0.2, and the brightness range must more
		// than double.
		Assert.True(after.Max(c => c.GetSaturation()) > before.Max(c => c.GetSaturation()) + 0.2);
		Assert.True(after.Max(c => c.GetBrightness()) - after.Min(c => c.GetBrightness()) > 2 * (before.Max(c => c.GetBrightness()) - before.Min(c => c.GetBrightness())));
	}

	[Fact]
	public void AutoWhiteBalanceReducesAColourCast()
	{
		// Blue is 40 above red in every pixel, so the average B − R starts at exactly 40 and must
		// fall below 32.
		Bitmap src = Make(i => Color.FromArgb(40 + i % 160, 40 + i % 160, 80 + i % 160));
		double before = Pixels(src).Average(c => c.B - c.R);
		double after = Pixels(new BitmapFilters().AutoWhiteBalance(src)).Average(c => c.B - c.R);
		Assert.True(after < 0.8 * before, "blue cast " + before + " became " + after);
	}

	[Fact]
	public void EachFilterReportsRisingProgressAndOneDoneUnderItsName()
	{
		BitmapFilters filters = new BitmapFilters();
		List<string> names = new List<string>();
		List<float> percents = new List<float>();
		List<string> done = new List<string>();
		filters.Progress += (name, percent) => { names.Add(name); percents.Add(percent); };
		filters.Done += name => done.Add(name);
		Bitmap src = Make(i => Color.FromArgb(i, 255 - i, i / 2));
		// Each filter is called through this array and paired by index with the name it should
		// report.
		Func<Bitmap, Bitmap>[] calls = { filters.AutoLevels, filters.AutoColors, filters.AutoContrast, filters.AutoWhiteBalance };
		string[] expected = { "AutoLevels", "AutoColors", "AutoContrast", "AutoWhiteBalance" };
		for (int f = 0; f < calls.Length; f++)
		{
			// The lists are cleared before each filter, so each call's events are checked on their
			// own.
			names.Clear(); percents.Clear(); done.Clear();
			calls[f](src);
			// Exactly one Done is expected, carrying the filter's name.
			Assert.Equal(new[] { expected[f] }, done);
			Assert.NotEmpty(percents);
			Assert.All(names, n => Assert.Equal(expected[f], n));
			// Each percentage must be at least the one before it.
			for (int i = 1; i < percents.Count; i++)
				Assert.True(percents[i] >= percents[i - 1]);
			Assert.All(percents, p => Assert.InRange(p, 0f, 100f));
		}
	}
}
