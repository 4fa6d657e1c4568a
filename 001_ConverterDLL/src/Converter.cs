/*
 * Wraps a native imaging library (Gfl) for managed callers. The constructor starts the library and
 * fills the static DefaultSaveParams, and Dispose shuts the library down. The save helpers copy
 * settings between the managed SAVE_PARAMS struct and the native GFL_SAVE_PARAMS; a ".gif" target
 * is first reduced to 256 colours. Effects resizes System.Drawing images by turning them into a
 * GDI bitmap handle, then into a native bitmap, and back again. DefaultSaveParams is static, so
 * every instance shares it and each new Converter resets it.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;

namespace ConverterDLL
{
	public class Converter:IDisposable
	{
		#region effects

		/// <summary>
		/// Created once per Converter; its Resize relies on the converter's static handle helpers.
		/// </summary>
		public Effects _effects;

		#endregion

		#region constructor

		/// <summary>
		/// Error receives the native status. gflLibraryInitEx runs only when gflLibraryInit
		/// returned 0.
		/// </summary>
		public Converter(ref int Error)
		{
			_effects = new Effects();

			Error = Gfl.gflLibraryInit();
			if(Error == 0)
				Error = Gfl.gflLibraryInitEx(0, 0, 0, 0);

			// These steps run whatever Error holds, so even a failed initialisation overwrites the
			// shared defaults.
			Gfl.gflEnableLZW(1);
			DefaultSaveParams.Quality	=			65;
			DefaultSaveParams.Progressive			=			false;
			DefaultSaveParams.OptimizeHuffmanTable	=			false;
			DefaultSaveParams.Compression			=			TIFFCompression.NO_COMPRESSION;
			DefaultSaveParams.CompressionLevel		=			7;
		}

		#endregion
		#region destructor

		private void LibraryExit()
		{
			Gfl.gflLibraryExit();
		}
		#endregion

		#region public

		#region common

		unsafe public int NumberOfFormats()
		{
			return Gfl.gflGetNumberOfFormat();
		}

		/// <summary>
		/// Static, so it can be called before any Converter exists. The path is copied to an ANSI
		/// buffer in unmanaged memory and passed as a char pointer.
		/// </summary>
		unsafe static public void SetPluginsPath(string path)
		{
			System.IntPtr pPath = Marshal.StringToHGlobalAnsi(path);
			Gfl.gflSetPluginsPathname((sbyte *)pPath.ToPointer());
		}

		#endregion

		#region file operation

		#region save

		/// <summary>
		/// Managed mirror of GFL_SAVE_PARAMS. _SetParameters writes it out and _InitConvertParams
		/// reads it back. flag travels in the native reserver1 field, and FormatName is mapped to
		/// and from a format index by name. Neither method copies Offset.
		/// </summary>
		public struct SAVE_PARAMS
		{
			#region constructor

			#region flag

			public Flags flag;

			#endregion

			#region FormatName

			public string FormatName;

			#endregion

			#region Compression

			public TIFFCompression Compression;

			#endregion

			#region Quality

			public int Quality;

			#endregion

			#region CompressionLevel

			public int CompressionLevel;

			#endregion

			#region Interlaced

			public bool Interlaced;

			#endregion

			#region Progressive

			public bool Progressive;

			#endregion

			#region OptimizeHuffmanTable

			public bool OptimizeHuffmanTable;

			#endregion

			#region InAscii

			public bool InAscii;

			#endregion

			#region Offset

			public int Offset;

			#endregion

			#region ChannelOrder

			public RAWChannelOrder ChannelOrder;

			#endregion

			#region ChannelType

			public RAWChannelType ChannelType;

			#endregion

			#endregion

		}

		#region Enums


		/// <summary>
		/// Each value is cast straight to short for the native Compression field; values 3 to 6
		/// have no name here.
		/// </summary>
		public enum TIFFCompression
		{
			NO_COMPRESSION = 0,
			RLE = 1,
			LZW = 2,
			CCITT_FAX3 = 7,
			CCITT_FAX3_2D = 8,
			CCITT_FAX4 = 9
		}

		public enum Dither
		{
			No_Dither,
			Pattern_Dither,
			Halftone45_Dither,
			HalfTone90_Dither,
			Adaptive,
			Floyd_Steinberg
		}

		/// <summary>
		/// Cast to int as the depth argument of gflChangeColorDepth; the numbering skips 10, 11 and
		/// 16.
		/// </summary>
		public enum ColorDepth
		{
			BINARY			= 1,
			_4GREY			= 2,
			_8GREY			= 3,
			_16GREY			= 4,
			_32GREY			= 5,
			_64GREY			= 6,
			_128GREY		= 7,
			_216GREY		= 8,
			_256GREY		= 9,

			_8COLORS		= 12,
			_16COLORS		= 13,
			_32COLORS		= 14,
			_64COLORS		= 15,
			_216COLORS		= 17,
			_256COLORS		= 18,
			RGB				= 19,
			RGBA			= 20,
			BGR				= 21,
			ABGR			= 22,
			BGRA			= 23
		}

		/// <summary>
		/// Stored as an int in the native reserver1 field.
		/// </summary>
		public enum Flags
		{
			SAVE_REPLACE_EXTENSION	= 0x0001,
			SAVE_ANYWAY				= 0x0004
		}

		public enum RAWChannelType
		{
			CTYPE_GREYSCALE,
			CTYPE_RGB,
			CTYPE_BGR,
			CTYPE_RGBA,
			CTYPE_ABGR,
			CTYPE_CMY,
			CTYPE_CMYK
		}

		public enum RAWChannelOrder
		{
			CORDER_INTERLEAVED,
			CORDER_SEQUENTIAL,
			CORDER_SEPARATE
		}

		#endregion

		/// <summary>
		/// Read only by _SetSaveParams when preparing a save.
		/// </summary>
		public static SAVE_PARAMS DefaultSaveParams = new SAVE_PARAMS();


		/// <summary>
		/// Takes the format from the file info and five values from the defaults. Interlaced,
		/// InAscii and the channel fields are left as they were.
		/// </summary>
		unsafe private static void _SetSaveParams(GFL_SAVE_PARAMS* gfl_save_params, GFL_FILE_INFORMATION* info)
		{
			gfl_save_params->Format = info->FormatIndex;
			gfl_save_params->Quality = (short)DefaultSaveParams.Quality;
			gfl_save_params->Progressive = (byte)(DefaultSaveParams.Progressive ? 1 : 0);
			gfl_save_params->OptimizeHuffmanTable = (byte)(DefaultSaveParams.OptimizeHuffmanTable ? 1 : 0);
			gfl_save_params->Compression = (short)DefaultSaveParams.Compression;
			gfl_save_params->CompressionLevel = (short)DefaultSaveParams.CompressionLevel;
		}

		/// <summary>
		/// The extension is the text after the last dot: "a.tar.gif" gives "gif", and a name with
		/// no dot gives "".
		/// </summary>
		unsafe private static void PrepareToSave(string src, GFL_BITMAP **src_bmp, GFL_SAVE_PARAMS *gfl_save_params, GFL_FILE_INFORMATION *info)
		{
			_SetSaveParams(gfl_save_params, info);
			int seek;
			seek = src.LastIndexOf('.');
			string ext;
			if(seek >= 0)
				ext = src.Substring(seek+1);
			else
				ext = "";
			// CompareTo is case-sensitive, so "photo.GIF" skips the GIF branch.
			if(ext.CompareTo("gif") == 0)
			{
				// GIF holds at most 256 colours. The bitmap is reduced without dithering, and
				// *src_bmp is replaced through the same pointer; the original is then freed.
				GFL_BITMAP * original_bmp = *src_bmp;
				// The original is freed only when the call returns 0; otherwise *src_bmp is left
				// to whatever the native call wrote.
				if(Gfl.gflChangeColorDepth(original_bmp, src_bmp, (int)ColorDepth._256COLORS, 0) == 0)
					Gfl.gflFreeBitmap(original_bmp);
				// reserver1 carries the Flags value (see _SetParameters).
				gfl_save_params->reserver1 = (int)Flags.SAVE_REPLACE_EXTENSION;
				// Set here because _SetSaveParams does not touch Interlaced.
				gfl_save_params->Interlaced = 1;
			}
		}

		/// <summary>
		/// GetHbitmap makes a new GDI bitmap that the caller must release with FreeHBitmap. The
		/// cast throws InvalidCastException for an Image that is not a Bitmap, such as a Metafile.
		/// </summary>
		unsafe private static HBITMAP__ * getHBitmap(Image src)
		{
			System.IntPtr pHBitmap = ((Bitmap)src).GetHbitmap();
			return (HBITMAP__ *)pHBitmap.ToPointer();
		}

		/// <summary>
		/// Deletes the GDI object through the pointer but leaves the handle variable holding its
		/// old value.
		/// </summary>
		unsafe private static void FreeHBitmap(HBITMAP__ **hBitmap)
		{
			Gfl.DeleteObject((*hBitmap));
		}

		/// <summary>
		/// FromHbitmap copies the pixels, so the handle can be deleted afterwards, as Resize does.
		/// </summary>
		unsafe private static Image getImage(HBITMAP__ *src)
		{
			return Image.FromHbitmap(new IntPtr(src));
		}

		/// <summary>
		/// Converts to 24-bit RGB using adaptive dithering.
		/// </summary>
		unsafe private static int ChangeColorDepth(GFL_BITMAP *src_bmp, GFL_BITMAP **dest_bmp)
		{
			return(Gfl.gflChangeColorDepth(src_bmp, dest_bmp, (int)ColorDepth.RGB, (int)Dither.Adaptive));
		}

		unsafe private static int ChangeToRGB(GFL_BITMAP *src_bmp, GFL_BITMAP **dest_bmp)
		{
			int error = 0;
			// Reads the first ushort of the native bitmap and treats it as the colour model. Only
			// values 2 and 4 are converted; for any other value it returns 0 and leaves *dest_bmp
			// unwritten, so the caller cannot use the result to tell whether dest was filled.
			ushort ColorModel = *((ushort *)src_bmp);
			if (ColorModel == 4 || ColorModel == 2)
			{
				error = Gfl.gflChangeColorDepth(src_bmp, dest_bmp, (int)ColorDepth.RGB, 0);
			}
			return error;
		}

		unsafe public string GetError(int error)
		{
			// The code is narrowed to short before the lookup.
			return new String(Gfl.gflGetErrorString((short)error));
		}

		/// <summary>
		/// Reverses _SetParameters: it turns the native format index back into a name and the byte
		/// flags into bools.
		/// </summary>
		unsafe private static void _InitConvertParams(ref SAVE_PARAMS save_params, GFL_SAVE_PARAMS *gfl_save_params)
		{
			save_params.flag = (Flags)gfl_save_params->reserver1;
			save_params.FormatName =  new string(Gfl.gflGetFormatNameByIndex(gfl_save_params->Format));
			save_params.Compression = (TIFFCompression)gfl_save_params->Compression;
			save_params.Quality = gfl_save_params->Quality;
			save_params.CompressionLevel = gfl_save_params->CompressionLevel;
			save_params.Interlaced = gfl_save_params->Interlaced != 0;
			save_params.Progressive = gfl_save_params->Progressive != 0;
			save_params.OptimizeHuffmanTable = gfl_save_params->OptimizeHuffmanTable != 0;
			save_params.InAscii = gfl_save_params->InAscii != 0;
			save_params.ChannelOrder = (RAWChannelOrder)gfl_save_params->ChannelOrder;
			save_params.ChannelType = (RAWChannelType)gfl_save_params->ChannelType;
		}

		unsafe private static void _SetParameters(SAVE_PARAMS save_params, GFL_SAVE_PARAMS *gfl_save_params)
		{
			gfl_save_params->reserver1 = (int)save_params.flag;
			// The ANSI copy is needed only for the index lookup and is freed straight after it.
			System.IntPtr pFormatName = Marshal.StringToHGlobalAnsi(save_params.FormatName);
			gfl_save_params->Format = Gfl.gflGetFormatIndexByName((sbyte *)pFormatName.ToPointer());
			Marshal.FreeHGlobal(pFormatName);
			gfl_save_params->Compression= (short)save_params.Compression;
			gfl_save_params->Quality = (short)save_params.Quality;
			gfl_save_params->CompressionLevel = (short)save_params.CompressionLevel;
			gfl_save_params->Interlaced = (byte)(save_params.Interlaced ? 1 : 0);
			gfl_save_params->Progressive = (byte)(save_params.Progressive ? 1 : 0);
			gfl_save_params->OptimizeHuffmanTable = (byte)(save_params.OptimizeHuffmanTable ? 1 : 0);
			gfl_save_params->InAscii = (byte)(save_params.InAscii ? 1 : 0);
			gfl_save_params->ChannelOrder = (short)save_params.ChannelOrder;
			gfl_save_params->ChannelType= (short)save_params.ChannelType;
		}

		/// <summary>
		/// Runs the shared cleanup with disposing true, then stops the finaliser.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion

		#region effects

		#region Effects classes

		public class Effects
		{
			#region Enum

			public enum EDGE_DETECT
			{
				LIGHT,
				MEDIUM,
				HEAVY
			}

			public enum FLIP_MODE
			{
				FLIP_HORIZONTAL,
				FLIP_VERTICAL,
				FLIP_BOTH
			}

			public enum RESIZE_MODE
			{
				RESIZE_QUICK=0,
				RESIZE_BILINEAR=1,
				RESIZE_HERMITE=2,
				RESIZE_GAUSSIAN=3,
				RESIZE_BELL=4,
				RESIZE_BSPLINE=5,
				RESIZE_MITCHELL=6,
				RESIZE_LANCZOS=7
			}

			#endregion

			#region constructor

			/// <summary>
			/// Copies the four ARGB bytes field by field.
			/// </summary>
			unsafe private void _SetColor(Color color, GFL_COLOR* gfl_color)
			{
				gfl_color->alpha = color.A;
				gfl_color->blue = color.B;
				gfl_color->green = color.G;
				gfl_color->red = color.R;
			}

			#endregion

			#region Resize

			/// <summary>
			/// On success dest becomes a new image of width x height. On an error dest is left as
			/// it was and the native error code is returned.
			/// </summary>
			unsafe public int Resize(Image src, ref Image dest, int width, int height, RESIZE_MODE mode)
			{
				HBITMAP__ * hBitmap = getHBitmap(src);
				GFL_BITMAP * src_bmp;
				GFL_BITMAP * dest_bmp;
				// The source goes to a GDI handle and then to a native bitmap; the handle is
				// deleted once that native copy exists.
				Gfl.gflConvertDDBIntoBitmap(hBitmap, &src_bmp);
				FreeHBitmap(&hBitmap);
				// mode is passed by its number, so RESIZE_BILINEAR sends 1. For example, resizing
				// 800x600 to 400x300 asks for exactly 400 by 300. src_bmp is freed before the
				// error check, so it is released on both paths.
				int error = Gfl.gflResize(src_bmp, &dest_bmp, width, height, (int)mode, 0);
				Gfl.gflFreeBitmap(src_bmp);
				if(error != 0)
					return error;
				// The result goes back through a fresh GDI handle, which is wrapped as an Image
				// and then deleted.
				Gfl.gflConvertBitmapIntoDDB(dest_bmp, &hBitmap);
				Gfl.gflFreeBitmap(dest_bmp);
				dest = getImage(hBitmap);
				FreeHBitmap(&hBitmap);
				return error;
			}

			#endregion

		}

		#endregion

		#endregion

		#region file informations

		public struct FILE_INFO
		{
			#region constructor

			#region Type

			public ushort Type;
			#endregion

			#region Origin

			public ushort Origin;
			#endregion

			#region Width

			public int Width;
			#endregion

			#region Height

			public int Height;
			#endregion

			#region FormatIndex

			public int FormatIndex;
			#endregion

			#region FormatName

			public string FormatName;
			#endregion

			#region Description

			public string Description;
			#endregion

			#region Xdpi

			public ushort Xdpi;
			#endregion

			#region Ydpi

			public ushort Ydpi;
			#endregion

			#region BitsPerComponent

			public ushort BitsPerComponent;
			#endregion

			#region ComponentsPerPixel

			public ushort ComponentsPerPixel;
			#endregion

			#region NumberOfImages

			public int NumberOfImages;
			#endregion

			#region FileSize

			public uint FileSize;
			#endregion

			#region ColorModel

			public ushort ColorModel;
			#endregion

			#region Compression

			public ushort Compression;
			#endregion

			#region CompressionDescription

			public string CompressionDescription;
			#endregion

			#endregion
		}

		#endregion

		#endregion

		#endregion

		#region protected

		/// <summary>
		/// disposing is true when called from Dispose(), and only then is the library shut down.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			// Free Unmanaged Memory, other objects maintained by the CLR don't need to be Disposed
			if(disposing)
			{
				Gfl.gflLibraryExit();
			}
		}

		#endregion
	}
}
