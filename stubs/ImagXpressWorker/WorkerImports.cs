// Stand-in for the native imaging engine (the worker DLL) behind Drarivan.ImagXpressSdk.
// The engine can't be had, so this managed WorkerImports does its work on System.Drawing (GDI+,
// libgdiplus under Mono): it keeps workspaces, image buffers and processors in tables keyed by the
// handles it hands out; an image is a Bitmap. It loads and saves BMP, JPEG, PNG, GIF and TIFF
// (TIFF pages and tags through TiffFile), queries files, edits TIFF pages, keeps tags, JPEG
// comments and the IPTC, MODCA and CALS lists, and raises progress, image-status and read events.
// The licence stays in force: every unlock is refused and the workspace runs in evaluation mode.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Drarivan.ImagXpressSdk
{
	internal sealed partial class WorkerImports
	{
		internal delegate bool DesignRunProc(int dwID);

		private sealed class Workspace
		{
			internal bool debug, progressEnabled, imageStatusEnabled;
			internal IntPtr logFile;
			internal DebugErrorLevel errorLevel;
			internal int progressPercent = 10;
			internal EvaluationMode evalMode;
			internal InternalLicenseEditionType edition = InternalLicenseEditionType.ImagXpressProfessional;
			internal DesignRunProc designRun;
		}

		private sealed class Tag
		{
			internal int number;
			internal byte level;
			internal short type;
			internal object data;
		}

		private sealed class ImageBuffer
		{
			internal int id;
			internal Workspace ws;
			internal Bitmap bitmap, undo;
			internal bool undoEnabled = true, autoInvalidate = true, cancel;
			internal ImageInfo info;
			internal ImageX.ImageXEventsDelegate events;
			internal ImageX.ImageChangedDelegate changed;
			internal MemoryStream callbackData;
			internal List<Tag> tags = new List<Tag>();
			internal List<string> comments = new List<string>();
			internal List<ImageXIptcData> iptc = new List<ImageXIptcData>();
			internal List<ImageCalsTag> cals = new List<ImageCalsTag>();
			internal List<ImageModcaTag> modca = new List<ImageModcaTag>();
			internal int tagAt, iptcAt, calsAt, modcaAt;
			internal IntPtr commentBstr;
		}

		// TIFF tags the stand-in writes from the pixels and resolution; a tag list never overrides them.
		private static readonly HashSet<int> Structural = new HashSet<int> { 256, 257, 258, 259, 262, 266, 273, 277, 278, 279, 282, 283, 284, 296, 317, 320, 322, 323, 324, 325, 338, 339, 347, 530, 531, 532, 33723 };
		private const ushort IptcTag = 33723;

		private static readonly object sync = new object();
		private static int loads, lastHandle;
		private static readonly Dictionary<IntPtr, Workspace> workspaces = new Dictionary<IntPtr, Workspace>();
		private static readonly Dictionary<IntPtr, ImageBuffer> buffers = new Dictionary<IntPtr, ImageBuffer>();
		private static readonly Dictionary<IntPtr, int> memoryBuffers = new Dictionary<IntPtr, int>();
		private static readonly HashSet<IntPtr> dibs = new HashSet<IntPtr>();

		[DllImport("gdiplus.dll")]
		private static extern int GdipDisposeImage(IntPtr image);

		#region Worker and workspace
		internal static void LoadWorkerDllFromResource() { lock (sync) loads++; }
		internal static bool IsWorkerDllLoaded() { lock (sync) return loads > 0; }
		internal static void UnloadWorkerDll() { lock (sync) if (loads > 0) loads--; }

		private static IntPtr NewHandle()
		{
			return new IntPtr(++lastHandle);
		}

		private static Workspace Ws(IntPtr worker)
		{
			lock (sync)
			{
				Workspace ws;
				return workspaces.TryGetValue(worker, out ws) ? ws : null;
			}
		}

		internal static Result IX_WrkrInit(out IntPtr worker, string name, IxControlType type)
		{
			lock (sync)
			{
				worker = NewHandle();
				workspaces[worker] = new Workspace();
			}
			return Result.Success;
		}

		internal static Result IX_WrkrInit2(IntPtr worker, int flags) { return Ws(worker) == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_WrkrDelete() { return Result.Success; }

		internal static Result SetDesignRun(IntPtr worker, DesignRunProc proc, int param)
		{
			Workspace ws = Ws(worker);
			if (ws == null) return Result.ErrorInvalidHandle;
			ws.designRun = proc;
			return Result.Success;
		}

		internal static Result IX_FreeWorkspace(IntPtr worker)
		{
			Workspace ws = Ws(worker);
			if (ws == null) return Result.ErrorInvalidHandle;
			lock (sync) workspaces.Remove(worker);
			if (ws.logFile != IntPtr.Zero) Marshal.FreeHGlobal(ws.logFile);
			return Result.Success;
		}

		internal static Result IX_GetDebug(IntPtr worker, out bool value) { Workspace ws = Ws(worker); value = ws != null && ws.debug; return ws == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetDebug(IntPtr worker, bool value) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.debug = value; return Result.Success; }
		internal static Result IX_GetErrorLevel(IntPtr worker, out DebugErrorLevel value) { Workspace ws = Ws(worker); value = ws == null ? DebugErrorLevel.Production : ws.errorLevel; return ws == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetErrorLevel(IntPtr worker, DebugErrorLevel value) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.errorLevel = value; return Result.Success; }
		internal static Result IX_GetProgressPercent(IntPtr worker, out int value) { Workspace ws = Ws(worker); value = ws == null ? 10 : ws.progressPercent; return ws == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetProgressPercent(IntPtr worker, int value) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.progressPercent = value; return Result.Success; }
		internal static Result IX_SetProgressEnabled(IntPtr worker, bool value) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.progressEnabled = value; return Result.Success; }
		internal static Result IX_SetImageStatusEnabled(IntPtr worker, bool value) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.imageStatusEnabled = value; return Result.Success; }

		/// <summary>
		/// The log file name is kept as a UTF-16 string the workspace owns until it changes or is freed.
		/// </summary>
		internal static Result IX_GetDebugLogFile(IntPtr worker, out IntPtr value) { Workspace ws = Ws(worker); value = ws == null ? IntPtr.Zero : ws.logFile; return ws == null ? Result.ErrorInvalidHandle : Result.Success; }

		internal static Result IX_SetDebugLogFile(IntPtr worker, string value)
		{
			Workspace ws = Ws(worker);
			if (ws == null) return Result.ErrorInvalidHandle;
			if (ws.logFile != IntPtr.Zero) Marshal.FreeHGlobal(ws.logFile);
			ws.logFile = value == null ? IntPtr.Zero : Marshal.StringToHGlobalUni(value);
			return Result.Success;
		}
		#endregion

		#region Licence
		// No key is made: every unlock is refused, and the workspace keeps working in evaluation mode.
		internal static Result IX_WrkrUnlockWeb(IntPtr worker, string unlockString) { return Result.ErrorInvalidLicense; }
		internal static Result IX_WrkrUnlockRunTime(IntPtr worker, int code1, int code2, int code3, int code4) { return Result.ErrorInvalidLicense; }
		internal static LicenseStatus IX_GetLicenseType(IntPtr worker) { return LicenseStatus.Evaluation; }
		internal static EvaluationMode IX_WrkrGetEvalMode(IntPtr worker) { Workspace ws = Ws(worker); return ws == null ? EvaluationMode.None : ws.evalMode; }
		internal static Result IX_WrkrSetEvalMode(IntPtr worker, EvaluationMode mode) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.evalMode = mode; return Result.Success; }
		internal static InternalLicenseEditionType IX_WrkrGetLicenseEdition(IntPtr worker) { Workspace ws = Ws(worker); return ws == null ? InternalLicenseEditionType.ImagXpressProfessional : ws.edition; }
		internal static Result IX_WrkrSetLicenseEdition(IntPtr worker, InternalLicenseEditionType edition) { Workspace ws = Ws(worker); if (ws == null) return Result.ErrorInvalidHandle; ws.edition = edition; return Result.Success; }

		/// <summary>
		/// Metadata is a Professional feature: the Standard edition choice is refused it.
		/// </summary>
		internal static Result IX_CheckProfessionalEdition(IntPtr worker)
		{
			Workspace ws = Ws(worker);
			if (ws == null) return Result.ErrorInvalidHandle;
			return ws.edition == InternalLicenseEditionType.ImagXpressProfessional ? Result.Success : Result.ErrorNoLicense;
		}
		#endregion

		#region Image buffers
		private static ImageBuffer Buf(IntPtr image)
		{
			lock (sync)
			{
				ImageBuffer b;
				return buffers.TryGetValue(image, out b) ? b : null;
			}
		}

		internal static Result IX_CreateImageBuffer(IntPtr worker, out int id, out IntPtr image)
		{
			Workspace ws = Ws(worker);
			id = 0;
			image = IntPtr.Zero;
			if (ws == null) return Result.ErrorInvalidHandle;
			lock (sync)
			{
				image = NewHandle();
				id = (int)image;
				buffers[image] = new ImageBuffer { id = id, ws = ws };
			}
			return Result.Success;
		}

		internal static Result IX_RegisterImageBufferEventDelegate(IntPtr image, ImageX.ImageXEventsDelegate d) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.events = d; return Result.Success; }
		internal static Result IX_RegisterImageBufferChangedDelegate(IntPtr image, ImageX.ImageChangedDelegate d) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.changed = d; return Result.Success; }
		internal static Result IX_ReleaseImageBufferDelegates(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.events = null; b.changed = null; return Result.Success; }

		internal static Result IX_DisposeImageBuffer(IntPtr image)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (b.bitmap != null) b.bitmap.Dispose();
			if (b.undo != null) b.undo.Dispose();
			if (b.commentBstr != IntPtr.Zero) Marshal.FreeBSTR(b.commentBstr);
			b.bitmap = b.undo = null;
			b.commentBstr = IntPtr.Zero;
			lock (sync) buffers.Remove(image);
			return Result.Success;
		}

		internal static Result IX_DeleteImageBuffer(int id)
		{
			lock (sync) buffers.Remove(new IntPtr(id));
			return Result.Success;
		}

		internal static Result IX_Cancel(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.cancel = true; return Result.Success; }
		internal static Result IX_InvalidateImageBuffer(IntPtr image) { return Buf(image) == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_GetPages(IntPtr image, out int pages) { ImageBuffer b = Buf(image); pages = b == null ? 0 : b.info.pages; return b == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_GetImageAutoInvalidate(IntPtr image, out bool value) { ImageBuffer b = Buf(image); value = b != null && b.autoInvalidate; return b == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetImageAutoInvalidate(IntPtr image, bool value) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.autoInvalidate = value; return Result.Success; }
		internal static Result IX_GetUndoEnabled(IntPtr image, out bool value) { ImageBuffer b = Buf(image); value = b != null && b.undoEnabled; return b == null ? Result.ErrorInvalidHandle : Result.Success; }

		internal static Result IX_SetUndoEnabled(IntPtr image, bool value)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			b.undoEnabled = value;
			if (!value && b.undo != null)
			{
				b.undo.Dispose();
				b.undo = null;
				Changed(b);
			}
			return Result.Success;
		}

		/// <summary>
		/// Swaps the image with the one before the last change, so a second Undo redoes it.
		/// </summary>
		internal static Result IX_Undo(IntPtr image)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (b.undo == null) return Result.ErrorNoImage;
			Bitmap current = b.bitmap;
			b.bitmap = b.undo;
			b.undo = current;
			Changed(b);
			return Result.Success;
		}

		/// <summary>
		/// Describes the image: size and depth from its bitmap, the rest as it was loaded or set.
		/// </summary>
		internal static Result IX_GetImageInfo(IntPtr image, ref ImageInfo info)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			info = b.info;
			info.width = b.bitmap == null ? 0 : b.bitmap.Width;
			info.height = b.bitmap == null ? 0 : b.bitmap.Height;
			info.bitsPerPixel = b.bitmap == null ? 0 : Image.GetPixelFormatSize(b.bitmap.PixelFormat);
			return Result.Success;
		}

		internal static Result IX_SetResolution(IntPtr image, ref ResolutionData resolution)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			b.info.resolution = resolution;
			if (b.bitmap != null && resolution.x > 0 && resolution.y > 0)
				b.bitmap.SetResolution(Dpi(resolution.x, resolution.units), Dpi(resolution.y, resolution.units));
			return Result.Success;
		}

		private static float Dpi(float value, GraphicsUnit units)
		{
			return units == GraphicsUnit.Millimeter ? value * 25.4f : value;
		}

		/// <summary>
		/// Puts a new bitmap in place. An edit keeps the old one for Undo while undo is enabled; a load
		/// drops it.
		/// </summary>
		private static void Replace(ImageBuffer b, Bitmap bitmap, bool edit)
		{
			if (b.undo != null && (edit ? b.undoEnabled : true))
				b.undo.Dispose();
			b.undo = null;
			if (edit && b.undoEnabled)
				b.undo = b.bitmap;
			else if (b.bitmap != null)
				b.bitmap.Dispose();
			b.bitmap = bitmap;
			Changed(b);
		}

		private static long SizeOf(Bitmap bitmap)
		{
			return bitmap == null ? 0 : (long)((bitmap.Width * Image.GetPixelFormatSize(bitmap.PixelFormat) + 31) / 32 * 4) * bitmap.Height;
		}

		private static void Changed(ImageBuffer b)
		{
			if (b.changed != null)
				b.changed(SizeOf(b.bitmap), SizeOf(b.undo));
		}

		private static Bitmap Copy(Image image)
		{
			return ((Bitmap)image).Clone(new Rectangle(0, 0, image.Width, image.Height), image.PixelFormat);
		}

		internal static Result IX_CopyImage(IntPtr target, IntPtr source)
		{
			ImageBuffer t = Buf(target), s = Buf(source);
			if (t == null || s == null) return Result.ErrorInvalidHandle;
			if (s.bitmap == null) return Result.ErrorNoImage;
			t.info = s.info;
			t.tags = s.tags.ConvertAll(x => new Tag { number = x.number, level = x.level, type = x.type, data = x.data });
			t.comments = new List<string>(s.comments);
			t.iptc = new List<ImageXIptcData>(s.iptc);
			t.cals = new List<ImageCalsTag>(s.cals);
			t.modca = new List<ImageModcaTag>(s.modca);
			Replace(t, Copy(s.bitmap), false);
			return Result.Success;
		}

		/// <summary>
		/// A blank image of 1, 4, 8, 24 or 32 bits per pixel filled with the colour (an OLE colour);
		/// indexed images take the palette entry nearest to it.
		/// </summary>
		internal static Result IX_CreateImage(IntPtr image, int width, int height, int bitsPerPixel, int oleColor, ref ResolutionData resolution, bool virtualImage)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (width < 1 || height < 1) return Result.ErrorInvalidOption;
			PixelFormat pf = PixelFormatOf(bitsPerPixel);
			if (pf == PixelFormat.Undefined) return Result.ErrorInvalidBitDepth;
			Color color = ColorTranslator.FromOle(oleColor);
			Bitmap bitmap = new Bitmap(width, height, pf);
			if (bitsPerPixel > 8)
				using (Graphics g = Graphics.FromImage(bitmap))
					g.Clear(color);
			else
			{
				Color[] pal = bitmap.Palette.Entries;
				int best = 0;
				for (int i = 1; i < pal.Length; i++)
					if (Distance(pal[i], color) < Distance(pal[best], color))
						best = i;
				byte fill = (byte)(bitsPerPixel == 8 ? best : bitsPerPixel == 4 ? best * 17 : best * 255);
				BitmapData bd = bitmap.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, pf);
				byte[] row = new byte[bd.Stride];
				for (int i = 0; i < row.Length; i++)
					row[i] = fill;
				for (int y = 0; y < height; y++)
					Marshal.Copy(row, 0, new IntPtr(bd.Scan0.ToInt64() + (long)y * bd.Stride), row.Length);
				bitmap.UnlockBits(bd);
			}
			b.info = new ImageInfo { pages = 1, resolution = resolution };
			b.tags.Clear();
			b.comments.Clear();
			b.iptc.Clear();
			Replace(b, bitmap, false);
			return IX_SetResolution(image, ref resolution);
		}

		private static int Distance(Color a, Color b)
		{
			return Math.Abs(a.R - b.R) + Math.Abs(a.G - b.G) + Math.Abs(a.B - b.B);
		}

		private static PixelFormat PixelFormatOf(int bitsPerPixel)
		{
			switch (bitsPerPixel)
			{
				case 1: return PixelFormat.Format1bppIndexed;
				case 4: return PixelFormat.Format4bppIndexed;
				case 8: return PixelFormat.Format8bppIndexed;
				case 24: return PixelFormat.Format24bppRgb;
				case 32: return PixelFormat.Format32bppArgb;
				default: return PixelFormat.Undefined;
			}
		}
		#endregion

		#region Events
		private static void Raise(ImageBuffer b, EventData e)
		{
			ImageX.ImageXEventsDelegate d = b.events;
			if (d != null)
				d(ref e);
		}

		/// <summary>
		/// Raises a progress event each time the work has gone on by the workspace's ProgressPercent,
		/// and once at 100 when it is complete.
		/// </summary>
		private static void Progress(ImageBuffer b, int percent, ref int reported)
		{
			if (!b.ws.progressEnabled || (percent < 100 && percent - reported < b.ws.progressPercent))
				return;
			reported = percent;
			EventData e = new EventData { Id = IxEventId.ProgressEvent };
			e.progress.percentDone = percent;
			e.progress.isComplete = percent >= 100;
			Raise(b, e);
		}

		private static void Status(ImageBuffer b, long bytesRead, bool complete)
		{
			if (!b.ws.imageStatusEnabled)
				return;
			EventData e = new EventData { Id = IxEventId.ImageStatusEvent };
			e.imageStatus.bytesRead = bytesRead;
			e.imageStatus.isComplete = complete;
			Raise(b, e);
		}

		/// <summary>
		/// Asks ImageX for stream data; false when the operation was cancelled.
		/// </summary>
		private static bool Callback(ImageBuffer b, CallbackEventId id)
		{
			EventData e = new EventData { Id = IxEventId.CBEvent };
			e.callback.id = id;
			Raise(b, e);
			return !b.cancel;
		}
		#endregion

		#region Loading
		/// <summary>
		/// Runs a file or decoding step and turns its exceptions into the engine's codes.
		/// </summary>
		private static Result Guard(Func<Result> step)
		{
			try
			{
				return step();
			}
			catch (FileNotFoundException) { return Result.ErrorFileOpen; }
			catch (DirectoryNotFoundException) { return Result.ErrorFileOpen; }
			catch (UnauthorizedAccessException) { return Result.ErrorFileCreate; }
			catch (IOException) { return Result.ErrorFileRead; }
			catch (OutOfMemoryException) { return Result.ErrorMemAlloc; }
			catch (ArgumentException) { return Result.ErrorFormat; }
			catch (ExternalException) { return Result.ErrorFormat; }
			catch (IndexOutOfRangeException) { return Result.ErrorFormat; }
			catch (NotImplementedException) { return Result.ErrorNotSupported; }
		}

		/// <summary>
		/// Reads a whole file, raising progress (up to 99) as it goes when a buffer is given.
		/// </summary>
		private static byte[] ReadFile(string filename, ImageBuffer b)
		{
			if (string.IsNullOrEmpty(filename))
				throw new FileNotFoundException();
			using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read))
			{
				byte[] data = new byte[fs.Length];
				int done = 0, reported = 0;
				int step = b == null ? data.Length : (int)Math.Max(1, ((long)data.Length * b.ws.progressPercent + 99) / 100);
				while (done < data.Length)
				{
					int n = fs.Read(data, done, Math.Min(step, data.Length - done));
					if (n <= 0)
						throw new EndOfStreamException();
					done += n;
					if (b != null)
					{
						Progress(b, (int)Math.Min(99, (long)done * 100 / data.Length), ref reported);
						Status(b, done, false);
					}
				}
				return data;
			}
		}

		private static ImageXFormat FormatOf(ImageFormat f)
		{
			Guid g = f.Guid;
			return g == ImageFormat.Bmp.Guid ? ImageXFormat.Bmp : g == ImageFormat.Jpeg.Guid ? ImageXFormat.Jpeg : g == ImageFormat.Png.Guid ? ImageXFormat.Png
				: g == ImageFormat.Gif.Guid ? ImageXFormat.Gif : g == ImageFormat.Tiff.Guid ? ImageXFormat.Tiff : ImageXFormat.Default;
		}

		private static Compression CompressionOf(ImageXFormat f)
		{
			switch (f)
			{
				case ImageXFormat.Bmp: return Compression.NoCompression;
				case ImageXFormat.Jpeg: return Compression.Jpeg;
				case ImageXFormat.Png: return Compression.Deflate;
				case ImageXFormat.Gif: return Compression.Lzw;
				default: return Compression.Unknown;
			}
		}

		/// <summary>
		/// Reads the description of a page and, with decode set, its pixels. TIFF pages and tags come
		/// through TiffFile; other formats have one page, decoded by GDI+.
		/// </summary>
		private static Result Read(byte[] data, int length, int page, bool decode, ref ImageInfo info, out Bitmap bitmap, List<Tag> tags, List<ImageXIptcData> iptc, List<string> comments)
		{
			bitmap = null;
			if (page < 0) return Result.IMG_ERR_BAD_PAGE_NUMBER;
			if (TiffFile.IsTiff(data, length))
			{
				if (length != data.Length)
					Array.Resize(ref data, length);
				List<TiffPage> pages = TiffFile.Read(data);
				if (page >= pages.Count) return Result.IMG_ERR_BAD_PAGE_NUMBER;
				TiffPage p = pages[page];
				info = new ImageInfo { format = ImageXFormat.Tiff, pages = pages.Count, compression = TiffFile.CompressionOf(p), resolution = TiffFile.ResolutionOf(p) };
				info.width = TiffFile.Number(p, 256, 0);
				info.height = TiffFile.Number(p, 257, 0);
				info.bitsPerPixel = TiffFile.BitsPerPixel(p);
				TagsOf(p, tags, iptc);
				if (decode)
				{
					bitmap = TiffFile.ToBitmap(p);
					if (bitmap == null)
						using (Image image = Image.FromStream(new MemoryStream(TiffFile.Write(new[] { p }))))
							bitmap = Copy(image);
				}
				return Result.Success;
			}
			using (MemoryStream ms = new MemoryStream(data, 0, length, false))
			using (Image image = Image.FromStream(ms, false, decode))
			{
				if (page > 0) return Result.IMG_ERR_BAD_PAGE_NUMBER;
				ImageXFormat format = FormatOf(image.RawFormat);
				info = new ImageInfo { format = format, pages = 1, compression = CompressionOf(format), width = image.Width, height = image.Height };
				info.bitsPerPixel = Image.GetPixelFormatSize(image.PixelFormat);
				info.resolution = new ResolutionData { x = image.HorizontalResolution, y = image.VerticalResolution, units = GraphicsUnit.Inch };
				Codec.ReadResolution(data, length, format, ref info.resolution);
				if (tags != null)
					foreach (PropertyItem item in image.PropertyItems)
						tags.Add(new Tag { number = item.Id, type = item.Type, data = Values(item.Type, item.Value) });
				if (comments != null && format == ImageXFormat.Jpeg)
					comments.AddRange(Codec.JpegComments(data, length));
				if (decode)
					bitmap = Copy(image);
			}
			return Result.Success;
		}

		/// <summary>
		/// Loads a page into the buffer: pixels, description, tags, comments and IPTC data. The undo
		/// image is dropped and undo enabled again.
		/// </summary>
		private static Result Load(ImageBuffer b, byte[] data, int length, int page)
		{
			return Guard(() =>
			{
				ImageInfo info = new ImageInfo();
				Bitmap bitmap;
				List<Tag> tags = new List<Tag>();
				List<ImageXIptcData> iptc = new List<ImageXIptcData>();
				List<string> comments = new List<string>();
				Result r = Read(data, length, page, true, ref info, out bitmap, tags, iptc, comments);
				if (r != Result.Success) return r;
				b.info = info;
				b.tags = tags;
				b.iptc = iptc;
				b.comments = comments;
				b.cals.Clear();
				b.modca.Clear();
				b.undoEnabled = true;
				Replace(b, bitmap, false);
				int reported = 0;
				Progress(b, 100, ref reported);
				Status(b, length, true);
				return Result.Success;
			});
		}

		internal static Result IX_LoadFile(IntPtr image, string filename, int page)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			byte[] data = null;
			Result r = Guard(() => { data = ReadFile(filename, b); return Result.Success; });
			return r != Result.Success ? r : Load(b, data, data.Length, page);
		}

		/// <summary>
		/// Only the file name and page are used. The internet options and every format record are
		/// ignored, so the file loads exactly as IX_LoadFile loads it, unlike the native engine,
		/// which takes these records as its load settings.
		/// </summary>
		internal static Result IX_LoadFileWithOptions(IntPtr image, string filename, int page, ref InternetOptionsData internet, ref WorkerRecord load, ref WorkerRecord jpeg, ref WorkerRecord metafile,
			ref WorkerRecord pdf, ref WorkerRecord pic, ref WorkerRecord raw, ref WorkerRecord tiff, ref WorkerRecord jbig2, ref WorkerRecord cad, ref WorkerRecord hdPhoto)
		{
			return IX_LoadFile(image, filename, page);
		}

		internal static Result IX_LoadBuffer(IntPtr image, byte[] buffer, int length, int page)
		{
			ImageBuffer b = Buf(image);
			return b == null ? Result.ErrorInvalidHandle : Load(b, buffer, length, page);
		}

		/// <summary>
		/// Every format record is ignored and the buffer loads exactly as IX_LoadBuffer loads it,
		/// unlike the native engine, which reads its load settings from these records.
		/// </summary>
		internal static Result IX_LoadBufferWithOptions(IntPtr image, byte[] buffer, int length, int page, ref WorkerRecord load, ref WorkerRecord jpeg, ref WorkerRecord metafile,
			ref WorkerRecord pdf, ref WorkerRecord pic, ref WorkerRecord raw, ref WorkerRecord tiff, ref WorkerRecord jbig2, ref WorkerRecord cad, ref WorkerRecord hdPhoto)
		{
			return IX_LoadBuffer(image, buffer, length, page);
		}

		/// <summary>
		/// Loads from ImageX's stream: raises Open, then Read until a read hands back no bytes through
		/// IX_WriteCallbackData, then Close. A cancel during the reads ends the load.
		/// </summary>
		internal static Result IX_LoadFromCallback(IntPtr image, int page)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			b.cancel = false;
			b.callbackData = new MemoryStream();
			try
			{
				if (!Callback(b, CallbackEventId.Open)) return Result.Cancel;
				long before;
				do
				{
					before = b.callbackData.Length;
					if (!Callback(b, CallbackEventId.Read)) return Result.Cancel;
					Status(b, b.callbackData.Length, false);
				} while (b.callbackData.Length > before);
				Callback(b, CallbackEventId.Close);
				byte[] data = b.callbackData.ToArray();
				return Load(b, data, data.Length, page);
			}
			finally
			{
				b.callbackData = null;
			}
		}

		/// <summary>
		/// The format records are ignored and the stream loads exactly as IX_LoadFromCallback loads
		/// it, unlike the native engine, which applies these records as load settings.
		/// </summary>
		internal static Result IX_LoadFromCallbackWithOptions(IntPtr image, int page, ref WorkerRecord load, ref WorkerRecord jpeg, ref WorkerRecord metafile,
			ref WorkerRecord pdf, ref WorkerRecord pic, ref WorkerRecord raw, ref WorkerRecord tiff, ref WorkerRecord jbig2, ref WorkerRecord cad, ref WorkerRecord hdPhoto)
		{
			return IX_LoadFromCallback(image, page);
		}

		internal static Result IX_WriteCallbackData(IntPtr image, byte[] buffer, int count)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (b.callbackData == null) return Result.ErrorInvalidPointer;
			if (count > 0)
				b.callbackData.Write(buffer, 0, count);
			return Result.Success;
		}

		/// <summary>
		/// Pixels handed over from a locked Bitmap: rows of the given stride, and for indexed depths
		/// the palette as ARGB values.
		/// </summary>
		internal static Result IX_LoadBitmap(IntPtr image, IntPtr scan0, int height, int width, int stride, int bitsPerPixel, int[] palette, int numEntries)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			PixelFormat pf = PixelFormatOf(bitsPerPixel);
			if (pf == PixelFormat.Undefined) return Result.ErrorInvalidBitDepth;
			Bitmap bitmap = new Bitmap(width, height, pf);
			int rowBytes = (width * bitsPerPixel + 7) / 8;
			byte[] row = new byte[rowBytes];
			BitmapData bd = bitmap.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, pf);
			for (int y = 0; y < height; y++)
			{
				Marshal.Copy(new IntPtr(scan0.ToInt64() + (long)y * stride), row, 0, rowBytes);
				Marshal.Copy(row, 0, new IntPtr(bd.Scan0.ToInt64() + (long)y * bd.Stride), rowBytes);
			}
			bitmap.UnlockBits(bd);
			if (numEntries > 0)
			{
				ColorPalette pal = bitmap.Palette;
				for (int i = 0; i < numEntries && i < pal.Entries.Length; i++)
					pal.Entries[i] = Color.FromArgb(palette[i]);
				bitmap.Palette = pal;
			}
			b.info = new ImageInfo { pages = 1, resolution = b.info.resolution };
			Replace(b, bitmap, false);
			return Result.Success;
		}

		/// <summary>
		/// Under Mono an HBITMAP is a GDI+ image handle, as Bitmap.GetHbitmap gives it.
		/// </summary>
		internal static Result IX_LoadHBitmap(IntPtr image, IntPtr hBitmap, IntPtr hPalette)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (hBitmap == IntPtr.Zero) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				using (Bitmap source = Image.FromHbitmap(hBitmap))
				{
					b.info = new ImageInfo { pages = 1, resolution = new ResolutionData { x = source.HorizontalResolution, y = source.VerticalResolution, units = GraphicsUnit.Inch } };
					Replace(b, Copy(source), false);
				}
				return Result.Success;
			});
		}

		/// <summary>
		/// Replaces the pixels with the HBITMAP's, as an edit that can be undone. An image of 24 or 32
		/// bits per pixel keeps its depth.
		/// </summary>
		internal static Result IX_SetHBitmap(IntPtr image, IntPtr hBitmap, IntPtr hPalette)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (hBitmap == IntPtr.Zero) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				using (Bitmap source = Image.FromHbitmap(hBitmap))
				{
					Bitmap bitmap = Copy(source);
					if (b.bitmap != null && Image.GetPixelFormatSize(b.bitmap.PixelFormat) > 8 && bitmap.PixelFormat != b.bitmap.PixelFormat)
					{
						Bitmap converted = bitmap.Clone(new Rectangle(0, 0, bitmap.Width, bitmap.Height), b.bitmap.PixelFormat);
						bitmap.Dispose();
						bitmap = converted;
					}
					Replace(b, bitmap, true);
				}
				return Result.Success;
			});
		}

		/// <summary>
		/// A packed DIB (BITMAPINFOHEADER, colour table, bits) in global memory, read as the BMP file
		/// it is the body of. With ownDib the memory is freed once read.
		/// </summary>
		internal static Result IX_LoadHDib(IntPtr image, IntPtr hDib, bool ownDib)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (hDib == IntPtr.Zero) return Result.ErrorInvalidHandle;
			int headerSize = Marshal.ReadInt32(hDib), height = Math.Abs(Marshal.ReadInt32(hDib, 8)), bits = Marshal.ReadInt16(hDib, 14);
			int compression = Marshal.ReadInt32(hDib, 16), imageSize = Marshal.ReadInt32(hDib, 20), colours = Marshal.ReadInt32(hDib, 32);
			int table = 4 * (colours != 0 ? colours : bits <= 8 ? 1 << bits : 0) + (compression == 3 && headerSize == 40 ? 12 : 0);
			if (imageSize == 0)
				imageSize = (Marshal.ReadInt32(hDib, 4) * bits + 31) / 32 * 4 * height;
			byte[] file = new byte[14 + headerSize + table + imageSize];
			file[0] = (byte)'B';
			file[1] = (byte)'M';
			BitConverter.GetBytes(file.Length).CopyTo(file, 2);
			BitConverter.GetBytes(14 + headerSize + table).CopyTo(file, 10);
			Marshal.Copy(hDib, file, 14, file.Length - 14);
			if (ownDib)
				IX_DisposeGDIResource(hDib);
			return Load(b, file, file.Length, 0);
		}

		internal static Result IX_GetHBitmap(IntPtr image, out IntPtr hBitmap, bool release)
		{
			ImageBuffer b = Buf(image);
			hBitmap = IntPtr.Zero;
			if (b == null) return Result.ErrorInvalidHandle;
			if (b.bitmap == null) return Result.ErrorNoImage;
			hBitmap = b.bitmap.GetHbitmap();
			if (release)
				Replace(b, null, false);
			return Result.Success;
		}

		internal static Result IX_GetDib(IntPtr image, out IntPtr hDib, bool release)
		{
			ImageBuffer b = Buf(image);
			hDib = IntPtr.Zero;
			if (b == null) return Result.ErrorInvalidHandle;
			if (b.bitmap == null) return Result.ErrorNoImage;
			MemoryStream ms = new MemoryStream();
			b.bitmap.Save(ms, ImageFormat.Bmp);
			byte[] file = ms.ToArray();
			hDib = Marshal.AllocHGlobal(file.Length - 14);
			Marshal.Copy(file, 14, hDib, file.Length - 14);
			lock (sync) dibs.Add(hDib);
			if (release)
				Replace(b, null, false);
			return Result.Success;
		}

		internal static Result IX_DisposeGDIResource(IntPtr handle)
		{
			if (handle == IntPtr.Zero) return Result.Success;
			bool dib;
			lock (sync) dib = dibs.Remove(handle);
			if (dib)
				Marshal.FreeHGlobal(handle);
			else
				GdipDisposeImage(handle);
			return Result.Success;
		}

		// CAD drawings are not images GDI+ can read: the stand-in has no CAD reader.
		internal static Result IX_CadOpen(IntPtr image, string filename) { return Result.ErrorFormat; }
		internal static Result IX_CadOpenWithOptions(IntPtr image, string filename, ref InternetOptionsData internet, ref WorkerRecord load, ref WorkerRecord cad) { return Result.ErrorFormat; }
		internal static Result IX_CadView(IntPtr image) { return Result.ErrorFormat; }
		internal static Result IX_CadViewWithOptions(IntPtr image, ref WorkerRecord load, ref WorkerRecord cad) { return Result.ErrorFormat; }
		internal static Result IX_CadClose(IntPtr image) { return Result.Success; }
		#endregion

		#region Queries and pages
		private static Result Query(IntPtr worker, Func<byte[]> read, int page, ref ImageInfo info)
		{
			if (Ws(worker) == null) return Result.ErrorInvalidHandle;
			ImageInfo found = new ImageInfo();
			Result r = Guard(() =>
			{
				byte[] data = read();
				Bitmap none;
				return Read(data, data.Length, page, false, ref found, out none, null, null, null);
			});
			if (r == Result.Success)
				info = found;
			return r;
		}

		/// <summary>
		/// The load record is ignored, and the handle is neither read nor set here; only the page
		/// description comes back.
		/// </summary>
		internal static Result IX_QueryFile(IntPtr worker, string filename, int page, ref ImageInfo info, ref WorkerRecord load, ref IntPtr handle)
		{
			return Query(worker, () => ReadFile(filename, null), page, ref info);
		}

		internal static Result IX_QueryBufferPtr(IntPtr worker, byte[] buffer, int length, int page, ref ImageInfo info, ref WorkerRecord load, ref IntPtr handle)
		{
			return Query(worker, () => { byte[] d = (byte[])buffer.Clone(); Array.Resize(ref d, length); return d; }, page, ref info);
		}

		internal static Result IX_NumPages(IntPtr worker, string filename, out int pages)
		{
			ImageInfo info = new ImageInfo();
			Result r = Query(worker, () => ReadFile(filename, null), 0, ref info);
			pages = r == Result.Success ? info.pages : -1;
			return r;
		}

		private static List<TiffPage> ReadTiff(string filename)
		{
			byte[] data = ReadFile(filename, null);
			if (!TiffFile.IsTiff(data, data.Length))
				throw new NotImplementedException();
			return TiffFile.Read(data);
		}

		private static Result WriteFile(string filename, byte[] data)
		{
			try
			{
				File.WriteAllBytes(filename, data);
				return Result.Success;
			}
			catch (UnauthorizedAccessException) { return Result.ErrorFileCreate; }
			catch (DirectoryNotFoundException) { return Result.ErrorFileCreate; }
			catch (IOException) { return Result.ErrorFileWrite; }
		}

		/// <summary>
		/// Inserts the first page of the source (a TIFF page as it is, another image as a new TIFF page)
		/// before the given page of the destination TIFF, which is made when missing.
		/// </summary>
		internal static Result IX_InsertPage(IntPtr image, string sourceFile, string targetFile, int page)
		{
			if (Buf(image) == null) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				byte[] data = ReadFile(sourceFile, null);
				TiffPage inserted;
				if (TiffFile.IsTiff(data, data.Length))
					inserted = TiffFile.Read(data)[0];
				else
				{
					ImageInfo info = new ImageInfo();
					Bitmap bitmap;
					Read(data, data.Length, 0, true, ref info, out bitmap, null, null, null);
					using (bitmap)
						inserted = TiffFile.FromBitmap(bitmap, info.resolution);
				}
				List<TiffPage> pages = File.Exists(targetFile) ? ReadTiff(targetFile) : new List<TiffPage>();
				if (page < 0 || page > pages.Count) return Result.IMG_ERR_BAD_PAGE_NUMBER;
				pages.Insert(page, inserted);
				return WriteFile(targetFile, TiffFile.Write(pages));
			});
		}

		/// <summary>
		/// Removes a page of a TIFF file; the only page of a file is not removed.
		/// </summary>
		internal static Result IX_DeletePage(IntPtr image, string filename, int page)
		{
			if (Buf(image) == null) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				List<TiffPage> pages = ReadTiff(filename);
				if (page < 0 || page >= pages.Count) return Result.IMG_ERR_BAD_PAGE_NUMBER;
				if (pages.Count == 1) return Result.ErrorInvalidOption;
				pages.RemoveAt(page);
				return WriteFile(filename, TiffFile.Write(pages));
			});
		}

		/// <summary>
		/// Rewrites a TIFF file with only what its pages use, dropping unreachable space.
		/// </summary>
		internal static Result IX_CompactFile(IntPtr image, string sourceFile, string targetFile)
		{
			if (Buf(image) == null) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				return WriteFile(targetFile, TiffFile.Write(ReadTiff(sourceFile)));
			});
		}
		#endregion

		#region Saving
		private static ImageXFormat FormatOfName(string filename)
		{
			switch (Path.GetExtension(filename ?? string.Empty).ToLowerInvariant())
			{
				case ".bmp": case ".dib": return ImageXFormat.Bmp;
				case ".jpg": case ".jpeg": case ".jpe": return ImageXFormat.Jpeg;
				case ".png": return ImageXFormat.Png;
				case ".gif": return ImageXFormat.Gif;
				case ".tif": case ".tiff": return ImageXFormat.Tiff;
				default: return ImageXFormat.Default;
			}
		}

		/// <summary>
		/// The image's TIFF page with its tags (except those the pixels decide) and IPTC data.
		/// </summary>
		private static TiffPage PageOf(ImageBuffer b)
		{
			TiffPage p = TiffFile.FromBitmap(b.bitmap, b.info.resolution);
			SetTags(p, b);
			return p;
		}

		private static void SetTags(TiffPage p, ImageBuffer b)
		{
			foreach (Tag t in b.tags)
				if (t.level == 0 && !Structural.Contains(t.number) && TiffFile.SizeOf(t.type) > 0 && t.data != null)
					p.Entries[(ushort)t.number] = new TiffEntry { Type = (ushort)t.type, Value = Bytes(t.type, t.data) };
			if (b.iptc.Count > 0)
				p.Entries[IptcTag] = new TiffEntry { Type = 7, Value = Codec.Iptc(b.iptc) };
		}

		/// <summary>
		/// Encodes the image in the format (Default: the file name's extension, else the format it was
		/// loaded in, else TIFF). A TIFF is appended to an existing file as a new page with multiPage.
		/// </summary>
		private static Result Encode(ImageBuffer b, string filename, ImageXFormat format, bool multiPage, out byte[] data)
		{
			data = null;
			if (b.bitmap == null) return Result.ErrorNoImage;
			if (format == ImageXFormat.Default)
				format = FormatOfName(filename);
			if (format == ImageXFormat.Default)
				format = b.info.format == ImageXFormat.Default ? ImageXFormat.Tiff : b.info.format;
			if (format == ImageXFormat.Tiff)
			{
				List<TiffPage> pages = (multiPage && !string.IsNullOrEmpty(filename) && File.Exists(filename)) ? ReadTiff(filename) : new List<TiffPage>();
				pages.Add(PageOf(b));
				data = TiffFile.Write(pages);
				return Result.Success;
			}
			MemoryStream ms = new MemoryStream();
			ImageFormat f = format == ImageXFormat.Bmp ? ImageFormat.Bmp : format == ImageXFormat.Jpeg ? ImageFormat.Jpeg : format == ImageXFormat.Png ? ImageFormat.Png : ImageFormat.Gif;
			b.bitmap.Save(ms, f);
			data = Codec.WriteResolution(ms.ToArray(), format, b.info.resolution);
			if (format == ImageXFormat.Jpeg)
				data = Codec.WithJpegComments(data, b.comments);
			return Result.Success;
		}

		/// <summary>
		/// Writes the encoded image in steps of the workspace's ProgressPercent, raising progress.
		/// </summary>
		private static Result Save(ImageBuffer b, string filename, ImageXFormat format, bool multiPage)
		{
			return Guard(() =>
			{
				byte[] data;
				Result r = Encode(b, filename, format, multiPage, out data);
				if (r != Result.Success) return r;
				if (string.IsNullOrEmpty(filename)) return Result.ErrorInvalidFilename;
				try
				{
					using (FileStream fs = new FileStream(filename, FileMode.Create, FileAccess.Write))
					{
						int done = 0, reported = 0, step = (int)Math.Max(1, ((long)data.Length * b.ws.progressPercent + 99) / 100);
						while (done < data.Length)
						{
							int n = Math.Min(step, data.Length - done);
							fs.Write(data, done, n);
							done += n;
							Progress(b, (int)Math.Min(99, (long)done * 100 / data.Length), ref reported);
						}
					}
				}
				catch (IOException e)
				{
					return (e is DirectoryNotFoundException || e is PathTooLongException) ? Result.ErrorFileCreate : Result.ErrorFileWrite;
				}
				int last = 0;
				Progress(b, 100, ref last);
				return Result.Success;
			});
		}

		/// <summary>
		/// The annotations record is ignored, so only the pixels and metadata of the buffer are
		/// written.
		/// </summary>
		internal static Result IX_SaveFile(IntPtr image, string filename, ref WorkerRecord annotations)
		{
			ImageBuffer b = Buf(image);
			return b == null ? Result.ErrorInvalidHandle : Save(b, filename, ImageXFormat.Default, false);
		}

		/// <summary>
		/// Saves to the file, or with saveToBuffer into global memory whose handle is put in the record
		/// for IX_LockBuffer and IX_UnlockAndFreeBuffer.
		/// </summary>
		internal static Result IX_SaveFileWithOptions(IntPtr image, string filename, ref InternetOptionsData internet, ref SaveOptionsData save, ref WorkerRecord annotations,
			ref WorkerRecord exif, ref WorkerRecord gif, ref WorkerRecord jls, ref WorkerRecord jp2, ref WorkerRecord jpeg, ref WorkerRecord ljp, ref WorkerRecord pdf,
			ref WorkerRecord png, ref WorkerRecord portable, ref TiffSaveData tiff, ref WorkerRecord wsq, ref WorkerRecord jbig2, ref WorkerRecord pic, ref WorkerRecord dcx,
			ref WorkerRecord icon, ref WorkerRecord hdp, ref WorkerRecord modca, ref WorkerRecord bmp)
		{
			// Of all the records only save.format, save.saveToBuffer, save.bufferHandle and
			// tiff.multiPage are used. The internet options, the annotations and every other
			// format record are ignored, unlike the native engine, which takes them as save
			// settings.
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (!save.saveToBuffer)
				return Save(b, filename, save.format, tiff.multiPage);
			byte[] data = null;
			ImageXFormat format = save.format;
			Result r = Guard(() => Encode(b, null, format, false, out data));
			if (r != Result.Success) return r;
			IntPtr handle = Marshal.AllocHGlobal(Math.Max(1, data.Length));
			Marshal.Copy(data, 0, handle, data.Length);
			lock (sync) memoryBuffers[handle] = data.Length;
			save.bufferHandle = handle;
			int reported = 0;
			Progress(b, 100, ref reported);
			return Result.Success;
		}

		internal static Result IX_LockBuffer(IntPtr handle, out IntPtr pointer, out int size)
		{
			lock (sync)
			{
				pointer = memoryBuffers.TryGetValue(handle, out size) ? handle : IntPtr.Zero;
				return pointer == IntPtr.Zero ? Result.ErrorInvalidHandle : Result.Success;
			}
		}

		internal static Result IX_UnlockAndFreeBuffer(IntPtr handle)
		{
			lock (sync)
				if (!memoryBuffers.Remove(handle))
					return Result.ErrorInvalidHandle;
			Marshal.FreeHGlobal(handle);
			return Result.Success;
		}
		#endregion

		#region Palette
		internal static Result IX_GetNumberPaletteEntries(IntPtr image, out int count)
		{
			ImageBuffer b = Buf(image);
			count = 0;
			if (b == null) return Result.ErrorInvalidHandle;
			if (b.bitmap == null) return Result.ErrorNoImage;
			if ((b.bitmap.PixelFormat & PixelFormat.Indexed) != 0)
				count = b.bitmap.Palette.Entries.Length;
			return Result.Success;
		}

		internal static Result IX_GetPaletteColor(IntPtr image, int index, out int color)
		{
			int count;
			Result r = IX_GetNumberPaletteEntries(image, out count);
			color = 0;
			if (r != Result.Success) return r;
			if (index < 0 || index >= count) return Result.ErrorPaletteIndex;
			color = ColorTranslator.ToWin32(Buf(image).bitmap.Palette.Entries[index]);
			return Result.Success;
		}

		internal static Result IX_SetPaletteColor(IntPtr image, int index, int color)
		{
			int count;
			Result r = IX_GetNumberPaletteEntries(image, out count);
			if (r != Result.Success) return r;
			if (index < 0 || index >= count) return Result.ErrorPaletteIndex;
			Bitmap bitmap = Buf(image).bitmap;
			ColorPalette pal = bitmap.Palette;
			pal.Entries[index] = ColorTranslator.FromWin32(color);
			bitmap.Palette = pal;
			return Result.Success;
		}
		#endregion

		#region Tags and metadata
		private static Type ElementOf(int type)
		{
			switch (type)
			{
				case 3: return typeof(ushort);
				case 4: case 5: case 13: return typeof(uint);
				case 6: return typeof(sbyte);
				case 8: return typeof(short);
				case 9: case 10: return typeof(int);
				case 11: return typeof(float);
				case 12: return typeof(double);
				default: return typeof(byte);
			}
		}

		/// <summary>
		/// A tag's little-endian bytes as an array of its type's element.
		/// </summary>
		private static Array Values(int type, byte[] bytes)
		{
			Type element = ElementOf(type);
			Array a = Array.CreateInstance(element, bytes.Length / Marshal.SizeOf(element));
			Buffer.BlockCopy(bytes, 0, a, 0, Buffer.ByteLength(a));
			return a;
		}

		private static byte[] Bytes(int type, object data)
		{
			string s = data as string;
			if (s != null)
				return Encoding.ASCII.GetBytes(s.EndsWith("\0") ? s : s + "\0");
			Array a = (Array)data;
			Type element = ElementOf(type);
			if (a.GetType().GetElementType() != element)
			{
				Array converted = Array.CreateInstance(element, a.Length);
				for (int i = 0; i < a.Length; i++)
					converted.SetValue(Convert.ChangeType(a.GetValue(i), element), i);
				a = converted;
			}
			byte[] bytes = new byte[Buffer.ByteLength(a)];
			Buffer.BlockCopy(a, 0, bytes, 0, bytes.Length);
			return bytes;
		}

		private static void TagsOf(TiffPage p, List<Tag> tags, List<ImageXIptcData> iptc)
		{
			foreach (KeyValuePair<ushort, TiffEntry> e in p.Entries)
			{
				if (e.Key == IptcTag)
				{
					if (iptc != null)
						iptc.AddRange(Codec.Iptc(e.Value.Value));
				}
				else if (tags != null)
					tags.Add(new Tag { number = e.Key, type = (short)e.Value.Type, data = Values(e.Value.Type, e.Value.Value) });
			}
		}

		private static Result Current(IntPtr image, out ImageBuffer b)
		{
			b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			return b.tagAt < b.tags.Count ? Result.Success : Result.ErrorTagNotFound;
		}

		private static Result NextAt(ImageBuffer b, int from, byte level)
		{
			b.tagAt = from;
			while (b.tagAt < b.tags.Count && b.tags[b.tagAt].level != level)
				b.tagAt++;
			return b.tagAt < b.tags.Count ? Result.Success : Result.ErrorTagNotFound;
		}

		internal static Result IX_FirstTag(IntPtr image, byte level) { ImageBuffer b = Buf(image); return b == null ? Result.ErrorInvalidHandle : NextAt(b, 0, level); }
		internal static Result IX_NextTag(IntPtr image) { ImageBuffer b; Result r = Current(image, out b); return r != Result.Success ? r : NextAt(b, b.tagAt + 1, b.tags[b.tagAt].level); }
		internal static int IX_GetTagNumber(IntPtr image) { ImageBuffer b; return Current(image, out b) == Result.Success ? b.tags[b.tagAt].number : 0; }
		internal static short IX_GetTagType(IntPtr image) { ImageBuffer b; return Current(image, out b) == Result.Success ? b.tags[b.tagAt].type : (short)0; }
		internal static Result IX_GetTagDataPtr(IntPtr image, out object data) { ImageBuffer b; Result r = Current(image, out b); data = r == Result.Success ? b.tags[b.tagAt].data : null; return r; }
		internal static Result IX_DeleteAllTags(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.tags.Clear(); return Result.Success; }

		internal static Result IX_AddTag(IntPtr image, int number, byte level, short type, int count, object data)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			// The count argument is ignored. The stored data keeps whatever length it has and is
			// converted only when the page is written.
			if (TiffFile.SizeOf(type) == 0 || data == null) return Result.ErrorAddingTagToImage;
			b.tags.RemoveAll(t => t.number == number && t.level == level);
			b.tags.Add(new Tag { number = number, level = level, type = type, data = data });
			return Result.Success;
		}

		internal static Result IX_GetJpgCmtCount(IntPtr image, out int count) { ImageBuffer b = Buf(image); count = b == null ? 0 : b.comments.Count; return b == null ? Result.ErrorInvalidHandle : Result.Success; }

		/// <summary>
		/// The comment as a BSTR the buffer owns until the next call or its disposal.
		/// </summary>
		internal static Result IX_GetJpegCmt(IntPtr image, int index, out IntPtr comment)
		{
			ImageBuffer b = Buf(image);
			comment = IntPtr.Zero;
			if (b == null) return Result.ErrorInvalidHandle;
			if (index < 0 || index >= b.comments.Count) return Result.ErrorNoComment;
			if (b.commentBstr != IntPtr.Zero) Marshal.FreeBSTR(b.commentBstr);
			comment = b.commentBstr = Marshal.StringToBSTR(b.comments[index]);
			return Result.Success;
		}

		internal static Result IX_JpegCmtDelete(IntPtr image, int index)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (index < 0 || index >= b.comments.Count) return Result.ErrorNoComment;
			b.comments.RemoveAt(index);
			return Result.Success;
		}

		internal static Result IX_JpegCmtAdd(IntPtr image, int index, string comment)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			if (comment == null || index < 0 || index > b.comments.Count || Encoding.UTF8.GetByteCount(comment) > 65533) return Result.ErrorAddComment;
			b.comments.Insert(index, comment);
			return Result.Success;
		}

		internal static Result IX_IPTCDeleteAllDataSet(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.iptc.Clear(); return Result.Success; }
		/// <summary>
		/// The length and type are stored exactly as given and are not checked against the field.
		/// </summary>
		internal static Result IX_IPTCAddDataSet(IntPtr image, byte record, byte dataSet, int type, int length, object field) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.iptc.Add(new ImageXIptcData(record, dataSet, length, type, field)); return Result.Success; }
		internal static Result IX_IPTCFirstDataSet(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.iptcAt = 0; return b.iptc.Count > 0 ? Result.Success : Result.ErrorTagNotFound; }
		internal static Result IX_IPTCNextDataSet(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.iptcAt++; return b.iptcAt < b.iptc.Count ? Result.Success : Result.ErrorTagNotFound; }

		internal static Result IX_IPTCGetDataSet(IntPtr image, out byte record, out byte dataSet, out int length, out int type, out object field)
		{
			ImageBuffer b = Buf(image);
			ImageXIptcData d = (b != null && b.iptcAt < b.iptc.Count) ? b.iptc[b.iptcAt] : null;
			record = d == null ? (byte)0 : d.Record;
			dataSet = d == null ? (byte)0 : d.DataSet;
			length = d == null ? 0 : (int)d.DataSetLength;
			type = d == null ? 0 : (int)d.DataSetType;
			field = d == null ? null : d.DataField;
			return b == null ? Result.ErrorInvalidHandle : d == null ? Result.ErrorTagNotFound : Result.Success;
		}

		internal static Result IX_CALSDeleteAllTag(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.cals.Clear(); return Result.Success; }
		internal static Result IX_CALSAddTag(IntPtr image, string id, string data) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.cals.Add(new ImageCalsTag(id, data)); return Result.Success; }
		internal static Result IX_CALSFirstTag(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.calsAt = 0; return b.cals.Count > 0 ? Result.Success : Result.ErrorTagNotFound; }
		internal static Result IX_CALSNextTag(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.calsAt++; return b.calsAt < b.cals.Count ? Result.Success : Result.ErrorTagNotFound; }

		internal static Result IX_CALSGetCurrentTag(IntPtr image, out string id, out string data)
		{
			ImageBuffer b = Buf(image);
			ImageCalsTag t = (b != null && b.calsAt < b.cals.Count) ? b.cals[b.calsAt] : null;
			id = t == null ? null : t.CalsId;
			data = t == null ? null : t.CalsData;
			return b == null ? Result.ErrorInvalidHandle : t == null ? Result.ErrorTagNotFound : Result.Success;
		}

		internal static Result IX_MODCADeleteAllTag(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.modca.Clear(); return Result.Success; }
		internal static Result IX_MODCAAddTag(IntPtr image, int id, int length, object field) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.modca.Add(new ImageModcaTag(id, length, field)); return Result.Success; }
		internal static Result IX_MODCAFirstTag(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.modcaAt = 0; return b.modca.Count > 0 ? Result.Success : Result.ErrorTagNotFound; }
		internal static Result IX_MODCANextTag(IntPtr image) { ImageBuffer b = Buf(image); if (b == null) return Result.ErrorInvalidHandle; b.modcaAt++; return b.modcaAt < b.modca.Count ? Result.Success : Result.ErrorTagNotFound; }

		internal static Result IX_MODCAGetCurrentTag(IntPtr image, out int id, out int length, out object field)
		{
			ImageBuffer b = Buf(image);
			ImageModcaTag t = (b != null && b.modcaAt < b.modca.Count) ? b.modca[b.modcaAt] : null;
			id = t == null ? 0 : t.ModcaId;
			length = t == null ? 0 : t.ModcaDataLength;
			field = t == null ? null : t.ModcaDataField;
			return b == null ? Result.ErrorInvalidHandle : t == null ? Result.ErrorTagNotFound : Result.Success;
		}

		/// <summary>
		/// Reads a file page's metadata into the buffer without its pixels: TIFF tags and IPTC data,
		/// JPEG comments, or the tags GDI+ reports for other formats.
		/// </summary>
		internal static Result IX_MetaGetPicList(IntPtr image, string filename, int page)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				byte[] data = ReadFile(filename, null);
				ImageInfo info = new ImageInfo();
				Bitmap none;
				List<Tag> tags = new List<Tag>();
				List<ImageXIptcData> iptc = new List<ImageXIptcData>();
				List<string> comments = new List<string>();
				Result r = Read(data, data.Length, page, false, ref info, out none, tags, iptc, comments);
				if (r != Result.Success) return r;
				b.tags = tags;
				b.iptc = iptc;
				b.comments = comments;
				return Result.Success;
			});
		}

		/// <summary>
		/// Writes the buffer's metadata into a file page: the tags and IPTC data of a TIFF page (the
		/// tags the pixels decide stay), or the comments of a JPEG file.
		/// </summary>
		internal static Result IX_MetaSetPicList(IntPtr image, string filename, int page)
		{
			ImageBuffer b = Buf(image);
			if (b == null) return Result.ErrorInvalidHandle;
			return Guard(() =>
			{
				byte[] data = ReadFile(filename, null);
				if (TiffFile.IsTiff(data, data.Length))
				{
					List<TiffPage> pages = TiffFile.Read(data);
					if (page < 0 || page >= pages.Count) return Result.IMG_ERR_BAD_PAGE_NUMBER;
					TiffPage p = pages[page];
					foreach (ushort tag in new List<ushort>(p.Entries.Keys))
						if (!Structural.Contains(tag) || tag == IptcTag)
							p.Entries.Remove(tag);
					SetTags(p, b);
					return WriteFile(filename, TiffFile.Write(pages));
				}
				if (data.Length > 3 && data[0] == 0xFF && data[1] == 0xD8)
				{
					if (page != 0) return Result.IMG_ERR_BAD_PAGE_NUMBER;
					return WriteFile(filename, Codec.WithJpegComments(data, b.comments));
				}
				return Result.ErrorNotSupported;
			});
		}
		#endregion
	}
}
