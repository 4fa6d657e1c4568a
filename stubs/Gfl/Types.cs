// Stand-in for the native GFL imaging library, which can't be had here: its types, with only the
// fields that ConverterDLL and this stand-in use.
using System;

/// <summary>
/// A bitmap handle. Under Mono, Bitmap.GetHbitmap hands out a GDI+ image as the handle.
/// </summary>
public struct HBITMAP__
{
	public int unused;
}

public struct GFL_COLOR
{
	public short red, green, blue, alpha;
}

public struct GFL_FILE_INFORMATION
{
	public int FormatIndex;
}

public struct GFL_SAVE_PARAMS
{
	public int reserver1;
	public int Format;
	public short Quality, Compression, CompressionLevel, ChannelOrder, ChannelType;
	public byte Progressive, OptimizeHuffmanTable, Interlaced, InAscii;
}

/// <summary>
/// Pixels are held in unmanaged memory, row after row. The colour model leads the struct.
/// </summary>
public unsafe struct GFL_BITMAP
{
	public ushort Type;
	public int Width, Height, BytesPerLine, BytesPerPixel;
	public byte* Data;
	/// <summary>256 red, green, blue triplets, for GFL_COLORS bitmaps only.</summary>
	public byte* ColorMap;
}
