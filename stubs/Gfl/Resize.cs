// Stand-in for the native GFL imaging library, which can't be had here: its resizing. Each output
// pixel is a weighted sum of source pixels, first along rows and then along columns, with the
// weights taken from the chosen method's filter.
using System;
using System.Collections.Generic;

public static unsafe partial class Gfl
{
	/// <summary>The filters in the order of the resize methods, each with its support radius.</summary>
	static readonly Func<double, double>[] filters =
	{
		x => x > -0.5 && x <= 0.5 ? 1 : 0,
		x => Math.Max(0, 1 - Math.Abs(x)),
		x => { x = Math.Abs(x); return x < 1 ? (2 * x - 3) * x * x + 1 : 0; },
		x => Math.Exp(-2 * x * x),
		x => { x = Math.Abs(x); return x < 0.5 ? 0.75 - x * x : x < 1.5 ? 0.5 * (x - 1.5) * (x - 1.5) : 0; },
		x => { x = Math.Abs(x); return x < 1 ? 0.5 * x * x * x - x * x + 2.0 / 3 : x < 2 ? (2 - x) * (2 - x) * (2 - x) / 6 : 0; },
		Mitchell,
		x => x == 0 ? 1 : Math.Abs(x) < 3 ? 3 * Math.Sin(Math.PI * x) * Math.Sin(Math.PI * x / 3) / (Math.PI * Math.PI * x * x) : 0
	};
	static readonly double[] supports = { 0.5, 1, 1, 1.25, 1.5, 2, 2, 3 };

	static double Mitchell(double x)
	{
		const double B = 1.0 / 3, C = 1.0 / 3;
		x = Math.Abs(x);
		if (x < 1)
			return ((12 - 9 * B - 6 * C) * x * x * x + (-18 + 12 * B + 6 * C) * x * x + (6 - 2 * B)) / 6;
		if (x < 2)
			return ((-B - 6 * C) * x * x * x + (6 * B + 30 * C) * x * x + (-12 * B - 48 * C) * x + (8 * B + 24 * C)) / 6;
		return 0;
	}

	/// <summary>
	/// For each output position, the source indexes it draws on and their weights, which add up to
	/// 1. When shrinking, the filter is widened so that every source pixel counts.
	/// </summary>
	static void Contributions(int srcSize, int dstSize, int method, out int[][] index, out double[][] weight)
	{
		double scale = (double)dstSize / srcSize;
		double width = Math.Max(1, 1 / scale);
		double radius = supports[method] * width;
		index = new int[dstSize][];
		weight = new double[dstSize][];
		for (int i = 0; i < dstSize; i++)
		{
			double center = (i + 0.5) / scale;
			List<int> idx = new List<int>();
			List<double> w = new List<double>();
			double sum = 0;
			for (int j = (int)Math.Floor(center - radius); j <= (int)Math.Ceiling(center + radius); j++)
			{
				double f = filters[method]((j + 0.5 - center) / width);
				if (f == 0)
					continue;
				idx.Add(Math.Min(Math.Max(j, 0), srcSize - 1));
				w.Add(f);
				sum += f;
			}
			if (sum == 0)
			{
				idx.Add(Math.Min((int)center, srcSize - 1));
				w.Add(sum = 1);
			}
			index[i] = idx.ToArray();
			weight[i] = w.ConvertAll(v => v / sum).ToArray();
		}
	}

	/// <summary>Resizes bitmaps that hold their colours directly (grey, RGB, BGRA).</summary>
	public static short gflResize(GFL_BITMAP* src, GFL_BITMAP** dst, int width, int height, int method, int flags)
	{
		if (width <= 0 || height <= 0 || method < 0 || method >= filters.Length)
			return GFL_ERROR_BAD_PARAMETERS;
		if (src == null || src->Type == GFL_COLORS)
			return GFL_ERROR_BAD_BITMAP;
		int bpp = src->BytesPerPixel;
		int[][] xIndex, yIndex;
		double[][] xWeight, yWeight;
		Contributions(src->Width, width, method, out xIndex, out xWeight);
		Contributions(src->Height, height, method, out yIndex, out yWeight);

		double[] rows = new double[src->Height * width * bpp];
		for (int y = 0; y < src->Height; y++)
		{
			byte* line = src->Data + y * src->BytesPerLine;
			for (int x = 0; x < width; x++)
				for (int c = 0; c < bpp; c++)
				{
					double v = 0;
					for (int k = 0; k < xIndex[x].Length; k++)
						v += line[xIndex[x][k] * bpp + c] * xWeight[x][k];
					rows[(y * width + x) * bpp + c] = v;
				}
		}

		GFL_BITMAP* d = NewBitmap(src->Type, width, height);
		for (int y = 0; y < height; y++)
			for (int x = 0; x < width; x++)
				for (int c = 0; c < bpp; c++)
				{
					double v = 0;
					for (int k = 0; k < yIndex[y].Length; k++)
						v += rows[(yIndex[y][k] * width + x) * bpp + c] * yWeight[y][k];
					d->Data[y * d->BytesPerLine + x * bpp + c] = (byte)Math.Min(255, Math.Max(0, Math.Round(v)));
				}
		*dst = d;
		return GFL_NO_ERROR;
	}
}
