// Stand-in for the native GFL imaging library (and Windows GDI's DeleteObject), which can't be had
// here. It holds only what ConverterDLL calls and does the work with the framework's own codecs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

public static unsafe partial class Gfl
{
	public const ushort GFL_GREY = 2, GFL_COLORS = 4, GFL_RGB = 16, GFL_BGRA = 256;
	public const short GFL_NO_ERROR = 0, GFL_ERROR_BAD_BITMAP = 7, GFL_ERROR_BAD_PARAMETERS = 50;

	static readonly Dictionary<short, string> errorTexts = new Dictionary<short, string>
	{
		{ GFL_NO_ERROR, "No error" },
		{ GFL_ERROR_BAD_BITMAP, "Bad bitmap" },
		{ GFL_ERROR_BAD_PARAMETERS, "Bad parameters" }
	};
	/// <summary>Texts handed out as ANSI strings stay allocated, as the native ones are static.</summary>
	static readonly Dictionary<string, IntPtr> ansiTexts = new Dictionary<string, IntPtr>();

	static List<string> formats = new List<string>();
	static string pluginsPath;
	static bool lzwEnabled;

	/// <summary>The formats are the ones the framework's own codecs read.</summary>
	public static short gflLibraryInit()
	{
		formats = new List<string>();
		foreach (ImageCodecInfo codec in ImageCodecInfo.GetImageDecoders())
			formats.Add(codec.FormatDescription.ToLowerInvariant());
		return GFL_NO_ERROR;
	}

	/// <summary>The memory callbacks are not used: 0 stands for the defaults.</summary>
	public static short gflLibraryInitEx(int alloc, int realloc, int free, int userParam)
	{
		return gflLibraryInit();
	}

	public static void gflLibraryExit()
	{
		formats = new List<string>();
	}

	public static void gflEnableLZW(int enable)
	{
		lzwEnabled = enable != 0;
	}

	public static void gflSetPluginsPathname(sbyte* path)
	{
		pluginsPath = new string(path);
	}

	public static int gflGetNumberOfFormat()
	{
		return formats.Count;
	}

	public static sbyte* gflGetFormatNameByIndex(int index)
	{
		return index >= 0 && index < formats.Count ? Ansi(formats[index]) : null;
	}

	/// <summary>Returns -1 for a name no codec has; case does not matter.</summary>
	public static int gflGetFormatIndexByName(sbyte* name)
	{
		return formats.IndexOf(new string(name).ToLowerInvariant());
	}

	public static sbyte* gflGetErrorString(short error)
	{
		string text;
		return Ansi(errorTexts.TryGetValue(error, out text) ? text : "Unknown error");
	}

	static sbyte* Ansi(string text)
	{
		IntPtr p;
		if (!ansiTexts.TryGetValue(text, out p))
			ansiTexts[text] = p = Marshal.StringToHGlobalAnsi(text);
		return (sbyte*)p;
	}

	#region bitmaps

	static GFL_BITMAP* NewBitmap(ushort type, int width, int height)
	{
		GFL_BITMAP* b = (GFL_BITMAP*)Marshal.AllocHGlobal(sizeof(GFL_BITMAP));
		b->Type = type;
		b->Width = width;
		b->Height = height;
		b->BytesPerPixel = type == GFL_BGRA ? 4 : type == GFL_RGB ? 3 : 1;
		b->BytesPerLine = width * b->BytesPerPixel;
		b->Data = (byte*)Marshal.AllocHGlobal(b->BytesPerLine * height);
		b->ColorMap = null;
		return b;
	}

	public static void gflFreeBitmap(GFL_BITMAP* bitmap)
	{
		Marshal.FreeHGlobal((IntPtr)bitmap->Data);
		if (bitmap->ColorMap != null)
			Marshal.FreeHGlobal((IntPtr)bitmap->ColorMap);
		Marshal.FreeHGlobal((IntPtr)bitmap);
	}

	/// <summary>Reads one pixel of any colour model as red, green, blue and alpha.</summary>
	static void ReadPixel(GFL_BITMAP* b, int x, int y, out int r, out int g, out int bl, out int a)
	{
		byte* p = b->Data + y * b->BytesPerLine + x * b->BytesPerPixel;
		a = 255;
		switch (b->Type)
		{
			case GFL_BGRA:
				bl = p[0]; g = p[1]; r = p[2]; a = p[3];
				break;
			case GFL_RGB:
				r = p[0]; g = p[1]; bl = p[2];
				break;
			case GFL_COLORS:
				r = b->ColorMap[p[0] * 3]; g = b->ColorMap[p[0] * 3 + 1]; bl = b->ColorMap[p[0] * 3 + 2];
				break;
			default:
				r = g = bl = p[0];
				break;
		}
	}

	/// <summary>
	/// Converts to RGB, or to 256 colours on a fixed palette of 8 reds, 8 greens and 4 blues. The
	/// dither mode is not used.
	/// </summary>
	public static short gflChangeColorDepth(GFL_BITMAP* src, GFL_BITMAP** dst, int mode, int dither)
	{
		const int RGB = 19, COLORS256 = 18;
		if (mode != RGB && mode != COLORS256)
			return GFL_ERROR_BAD_PARAMETERS;
		GFL_BITMAP* d = NewBitmap(mode == RGB ? GFL_RGB : GFL_COLORS, src->Width, src->Height);
		if (mode == COLORS256)
		{
			d->ColorMap = (byte*)Marshal.AllocHGlobal(768);
			for (int i = 0; i < 256; i++)
			{
				d->ColorMap[i * 3] = (byte)((i >> 5) * 255 / 7);
				d->ColorMap[i * 3 + 1] = (byte)(((i >> 2) & 7) * 255 / 7);
				d->ColorMap[i * 3 + 2] = (byte)((i & 3) * 255 / 3);
			}
		}
		for (int y = 0; y < src->Height; y++)
			for (int x = 0; x < src->Width; x++)
			{
				int r, g, b, a;
				ReadPixel(src, x, y, out r, out g, out b, out a);
				byte* p = d->Data + y * d->BytesPerLine + x * d->BytesPerPixel;
				if (mode == RGB)
				{
					p[0] = (byte)r; p[1] = (byte)g; p[2] = (byte)b;
				}
				else
					p[0] = (byte)(((r * 7 + 127) / 255) << 5 | ((g * 7 + 127) / 255) << 2 | (b * 3 + 127) / 255);
			}
		*dst = d;
		return GFL_NO_ERROR;
	}

	public static short gflConvertDDBIntoBitmap(HBITMAP__* hBitmap, GFL_BITMAP** dst)
	{
		using (Bitmap bmp = Image.FromHbitmap((IntPtr)hBitmap))
		{
			GFL_BITMAP* d = NewBitmap(GFL_BGRA, bmp.Width, bmp.Height);
			BitmapData bd = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
			for (int y = 0; y < d->Height; y++)
				Buffer.MemoryCopy((byte*)bd.Scan0 + y * bd.Stride, d->Data + y * d->BytesPerLine, d->BytesPerLine, d->BytesPerLine);
			bmp.UnlockBits(bd);
			*dst = d;
		}
		return GFL_NO_ERROR;
	}

	public static short gflConvertBitmapIntoDDB(GFL_BITMAP* src, HBITMAP__** hBitmap)
	{
		using (Bitmap bmp = new Bitmap(src->Width, src->Height, PixelFormat.Format32bppArgb))
		{
			BitmapData bd = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
			for (int y = 0; y < src->Height; y++)
				for (int x = 0; x < src->Width; x++)
				{
					int r, g, b, a;
					ReadPixel(src, x, y, out r, out g, out b, out a);
					byte* p = (byte*)bd.Scan0 + y * bd.Stride + x * 4;
					p[0] = (byte)b; p[1] = (byte)g; p[2] = (byte)r; p[3] = (byte)a;
				}
			bmp.UnlockBits(bd);
			*hBitmap = (HBITMAP__*)bmp.GetHbitmap();
		}
		return GFL_NO_ERROR;
	}

	[DllImport("gdi32.dll", EntryPoint = "DeleteObject")]
	static extern int GdiDeleteObject(IntPtr handle);

	[DllImport("gdiplus.dll")]
	static extern int GdipDisposeImage(IntPtr image);

	/// <summary>On Windows a bitmap handle is a GDI object; under Mono it is a GDI+ image.</summary>
	public static int DeleteObject(HBITMAP__* handle)
	{
		if (Environment.OSVersion.Platform == PlatformID.Win32NT)
			return GdiDeleteObject((IntPtr)handle);
		return GdipDisposeImage((IntPtr)handle) == 0 ? 1 : 0;
	}

	#endregion
}
