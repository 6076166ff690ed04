// Stand-in for the native imaging engine behind Drarivan.ImagXpressSdk: its processors.
// A processor keeps its settings (progress, area, region, contrast method, background colour,
// palette) in a table keyed by the id handed out. What GDI+ does in a call or a short pass over the
// pixels is done for real (Flip, Mirror, Rotate, Crop, Resize, Negate, Brightness, Contrast, Gamma,
// ColorDepth, Binarize, the grey-scale transforms, AdjustRGB, ReplaceColors, the colour counts, the
// Alpha operations, ColorSeparation and ColorJoin, Merge, Tile), keeping to the area or region when
// one is enabled for the passes over the pixels, Flip, Mirror and Tile. The engine's own filters and
// document clean-ups (blur, despeckle, deskew, red-eye, line removal, ...) are not rebuilt: they return
// success and leave the pixels as they are.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace Drarivan.ImagXpressSdk
{
	internal sealed partial class WorkerImports
	{
		private sealed class ProcessorState
		{
			internal Processor.ProcessorEventsDelegate events;
			internal bool progressEnabled, areaEnabled, regionEnabled;
			internal int progressPercent = 10, backgroundColor;
			internal Rectangle area;
			internal List<Point> regionPoints = new List<Point>();
			internal ContrastMethod contrastMethod;
			internal IntPtr logPalette;
		}

		private static readonly Dictionary<int, ProcessorState> processors = new Dictionary<int, ProcessorState>();

		private static ProcessorState Proc(int id)
		{
			lock (sync)
			{
				ProcessorState p;
				return processors.TryGetValue(id, out p) ? p : null;
			}
		}

		internal static Result IX_ProcessorInit(out int id, IntPtr worker)
		{
			id = 0;
			if (Ws(worker) == null) return Result.ErrorInvalidHandle;
			lock (sync)
			{
				id = (int)NewHandle();
				processors[id] = new ProcessorState();
			}
			return Result.Success;
		}

		internal static Result IX_ProcessorDelete(int id) { lock (sync) return processors.Remove(id) ? Result.Success : Result.ErrorInvalidHandle; }
		internal static Result IX_RegisterProcessorEventDelegate(int id, Processor.ProcessorEventsDelegate d) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.events = d; return Result.Success; }
		internal static Result IX_ReleaseProcessorEventDelegate(int id) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.events = null; return Result.Success; }
		internal static Result IX_SetProcessorProgressEnabled(int id, bool value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.progressEnabled = value; return Result.Success; }
		internal static Result IX_GetProcessorProgressPercent(int id, out int value) { ProcessorState p = Proc(id); value = p == null ? 10 : p.progressPercent; return p == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetProcessorProgressPercent(int id, int value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.progressPercent = value; return Result.Success; }
		internal static Result IX_SetContrastMethod(int id, ContrastMethod value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.contrastMethod = value; return Result.Success; }
		internal static Result IX_SetLogPaletteFile(int id, IntPtr value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.logPalette = value; return Result.Success; }
		internal static Result IX_SetBackGroundColor(int id, int color) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.backgroundColor = color; return Result.Success; }

		// The area and the region exclude each other: enabling one disables the other.
		internal static Result IX_Area(int id, bool enabled, int x, int y, int width, int height) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.area = new Rectangle(x, y, width, height); return IX_SetIPArea(id, enabled); }
		internal static Result IX_SetIPArea(int id, bool value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.areaEnabled = value; if (value) p.regionEnabled = false; return Result.Success; }
		internal static Result IX_GetIPArea(int id, out bool value) { ProcessorState p = Proc(id); value = p != null && p.areaEnabled; return p == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_SetRgnEnabled(int id, bool value) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.regionEnabled = value; if (value) p.areaEnabled = false; return Result.Success; }
		internal static Result IX_GetRgnEnabled(int id, out bool value) { ProcessorState p = Proc(id); value = p != null && p.regionEnabled; return p == null ? Result.ErrorInvalidHandle : Result.Success; }
		internal static Result IX_RgnAddPoint(int id, int x, int y) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.regionPoints.Add(new Point(x, y)); return Result.Success; }
		internal static Result IX_RgnCreate(int id) { return IX_SetRgnEnabled(id, true); }
		internal static Result IX_RgnDelete(int id) { ProcessorState p = Proc(id); if (p == null) return Result.ErrorInvalidHandle; p.regionPoints.Clear(); p.regionEnabled = false; return Result.Success; }

		internal static Result IX_RgnCreateFromRect(int id, ProcessorRect rect, RegionType regionType)
		{
			ProcessorState p = Proc(id);
			if (p == null) return Result.ErrorInvalidHandle;
			p.regionPoints.Clear();
			p.regionPoints.AddRange(new[] { new Point(rect.x, rect.y), new Point(rect.width, rect.y), new Point(rect.width, rect.height), new Point(rect.x, rect.height) });
			return IX_SetRgnEnabled(id, true);
		}

		#region Operations done for real on the bitmap
		private static Result Get(IntPtr image, int id, out ImageBuffer b, out ProcessorState p)
		{
			b = Buf(image);
			p = Proc(id);
			return b == null || p == null ? Result.ErrorInvalidHandle : b.bitmap == null ? Result.ErrorNoImage : Result.Success;
		}

		/// <summary>
		/// Puts the result in place as an edit that Undo takes back, and reports the work complete.
		/// </summary>
		private static Result Done(ImageBuffer b, ProcessorState p, Bitmap bitmap)
		{
			Replace(b, bitmap, true);
			int reported = 0;
			Progress(p, 100, ref reported);
			return Result.Success;
		}

		private static void Progress(ProcessorState p, int percent, ref int reported)
		{
			Processor.ProcessorEventsDelegate d = p.events;
			if (!p.progressEnabled || d == null || (percent < 100 && percent - reported < p.progressPercent))
				return;
			reported = percent;
			EventData e = new EventData { Id = IxEventId.ProgressEvent };
			e.progress.percentDone = percent;
			e.progress.isComplete = percent >= 100;
			d(ref e);
		}

		private static bool IsIndexed(Bitmap bitmap) { return (bitmap.PixelFormat & PixelFormat.Indexed) != 0; }
		private static int Lum(Color c) { return (c.R * 299 + c.G * 587 + c.B * 114) / 1000; }
		private static int Clamp(int v) { return v < 0 ? 0 : v > 255 ? 255 : v; }

		/// <summary>
		/// A copy in another pixel format, drawn pixel for pixel (GDI+ converts nothing on Clone).
		/// </summary>
		private static Bitmap To(Bitmap bitmap, PixelFormat pf)
		{
			Bitmap t = new Bitmap(bitmap.Width, bitmap.Height, pf);
			using (Graphics g = Graphics.FromImage(t))
			{
				g.CompositingMode = CompositingMode.SourceCopy;
				g.DrawImage(bitmap, new Rectangle(0, 0, t.Width, t.Height));
			}
			return t;
		}

		/// <summary>
		/// An editable copy: indexed images become 24 bits per pixel.
		/// </summary>
		private static Bitmap Editable(Bitmap bitmap) { return IsIndexed(bitmap) ? To(bitmap, PixelFormat.Format24bppRgb) : Copy(bitmap); }

		/// <summary>
		/// The pixels as ARGB values, row after row.
		/// </summary>
		private static int[] Read(Bitmap bitmap)
		{
			if (IsIndexed(bitmap))
				using (Bitmap t = To(bitmap, PixelFormat.Format32bppArgb))
					return Read(t);
			int w = bitmap.Width, h = bitmap.Height;
			int[] px = new int[w * h];
			BitmapData d = bitmap.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
			for (int y = 0; y < h; y++)
				Marshal.Copy(new IntPtr(d.Scan0.ToInt64() + (long)y * d.Stride), px, y * w, w);
			bitmap.UnlockBits(d);
			return px;
		}

		private static Bitmap Write(Bitmap bitmap, int[] px)
		{
			int w = bitmap.Width, h = bitmap.Height;
			BitmapData d = bitmap.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
			for (int y = 0; y < h; y++)
				Marshal.Copy(px, y * w, new IntPtr(d.Scan0.ToInt64() + (long)y * d.Stride), w);
			bitmap.UnlockBits(d);
			return bitmap;
		}

		/// <summary>
		/// An indexed bitmap of 1, 4 or 8 bits per pixel from palette indexes; a null palette keeps
		/// the one GDI+ gives the depth.
		/// </summary>
		private static Bitmap Indexed(int w, int h, int bits, Func<int, Color> palette, int[] index)
		{
			Bitmap bitmap = new Bitmap(w, h, PixelFormatOf(bits));
			if (palette != null)
			{
				ColorPalette pal = bitmap.Palette;
				for (int i = 0; i < pal.Entries.Length; i++)
					pal.Entries[i] = palette(i);
				bitmap.Palette = pal;
			}
			BitmapData d = bitmap.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, bitmap.PixelFormat);
			byte[] row = new byte[d.Stride];
			int per = 8 / bits;
			for (int y = 0; y < h; y++)
			{
				Array.Clear(row, 0, row.Length);
				for (int x = 0; x < w; x++)
					row[x / per] |= (byte)(index[y * w + x] << (8 - bits - x % per * bits));
				Marshal.Copy(row, 0, new IntPtr(d.Scan0.ToInt64() + (long)y * d.Stride), row.Length);
			}
			bitmap.UnlockBits(d);
			return bitmap;
		}

		private static Color Grey(int i) { return Color.FromArgb(i, i, i); }

		/// <summary>
		/// The bytes of an 8-bit plane given by its rows.
		/// </summary>
		private static byte[] Plane(int w, int h, int stride, IntPtr scan0)
		{
			byte[] plane = new byte[w * h];
			for (int y = 0; y < h; y++)
				Marshal.Copy(new IntPtr(scan0.ToInt64() + (long)y * stride), plane, y * w, w);
			return plane;
		}

		/// <summary>
		/// The plane of an HBITMAP: the indexes of an 8-bit indexed one, else the grey level.
		/// </summary>
		private static byte[] Plane(IntPtr handle, out Size size)
		{
			using (Bitmap bitmap = Image.FromHbitmap(handle))
			{
				size = bitmap.Size;
				if (bitmap.PixelFormat != PixelFormat.Format8bppIndexed)
					return Array.ConvertAll(Read(bitmap), v => (byte)Lum(Color.FromArgb(v)));
				BitmapData d = bitmap.LockBits(new Rectangle(Point.Empty, size), ImageLockMode.ReadOnly, bitmap.PixelFormat);
				try { return Plane(size.Width, size.Height, d.Stride, d.Scan0); }
				finally { bitmap.UnlockBits(d); }
			}
		}

		/// <summary>
		/// Which pixels the area or region takes in; null when neither is enabled.
		/// </summary>
		private static bool[] Mask(ProcessorState p, Bitmap bitmap)
		{
			if (!p.areaEnabled && !(p.regionEnabled && p.regionPoints.Count > 2))
				return null;
			using (Bitmap m = new Bitmap(bitmap.Width, bitmap.Height, PixelFormat.Format32bppArgb))
			{
				using (Graphics g = Graphics.FromImage(m))
					if (p.areaEnabled)
						g.FillRectangle(Brushes.White, p.area);
					else
						g.FillPolygon(Brushes.White, p.regionPoints.ToArray());
				return Array.ConvertAll(Read(m), v => v != 0);
			}
		}

		/// <summary>
		/// Changes each pixel inside the area or region, raising progress as rows are done. An
		/// indexed image with neither changes its palette and keeps its depth.
		/// </summary>
		private static Result Pass(IntPtr image, int id, Func<Color, Color> f)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			bool[] mask = Mask(p, b.bitmap);
			Bitmap bitmap;
			int reported = 0;
			if (IsIndexed(b.bitmap) && mask == null)
			{
				bitmap = Copy(b.bitmap);
				ColorPalette pal = bitmap.Palette;
				for (int i = 0; i < pal.Entries.Length; i++)
					pal.Entries[i] = f(pal.Entries[i]);
				bitmap.Palette = pal;
				Progress(p, 100, ref reported);
			}
			else
			{
				bitmap = Editable(b.bitmap);
				int[] px = Read(bitmap);
				int w = bitmap.Width, h = bitmap.Height;
				for (int y = 0; y < h; y++)
				{
					for (int i = y * w; i < y * w + w; i++)
						if (mask == null || mask[i])
							px[i] = f(Color.FromArgb(px[i])).ToArgb();
					Progress(p, (y + 1) * 100 / h, ref reported);
				}
				Write(bitmap, px);
			}
			Replace(b, bitmap, true);
			return Result.Success;
		}

		/// <summary>
		/// A pass through one table per colour channel (0 red, 1 green, 2 blue); results are clamped.
		/// </summary>
		private static Result Channels(IntPtr image, int id, Func<int, int, int> f)
		{
			byte[][] t = new byte[3][];
			for (int c = 0; c < 3; c++)
			{
				t[c] = new byte[256];
				for (int v = 0; v < 256; v++)
					t[c][v] = (byte)Clamp(f(c, v));
			}
			return Pass(image, id, x => Color.FromArgb(x.A, t[0][x.R], t[1][x.G], t[2][x.B]));
		}

		/// <summary>
		/// Goes over the pixels inside the area or region without changing them.
		/// </summary>
		private static Result Count(IntPtr image, int id, Action<int> each)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			int[] px = Read(b.bitmap);
			bool[] mask = Mask(p, b.bitmap);
			for (int i = 0; i < px.Length; i++)
				if (mask == null || mask[i])
					each(px[i]);
			return Result.Success;
		}

		internal static Result IX_Brightness(IntPtr image, int id, short intensity) { return Channels(image, id, (c, v) => v + intensity * 255 / 100); }
		internal static Result IX_Contrast(IntPtr image, int id, short intensity) { return Channels(image, id, (c, v) => 128 + (v - 128) * (100 + intensity) / 100); }
		internal static Result IX_Gamma(IntPtr image, int id, float gamma) { return Channels(image, id, (c, v) => (int)Math.Round(255 * Math.Pow(v / 255.0, 1 / gamma))); }
		internal static Result IX_Negate(IntPtr image, int id) { return Channels(image, id, (c, v) => 255 - v); }

		/// <summary>
		/// Relative changes are percents of each value; the others are added to it.
		/// </summary>
		internal static Result IX_AdjustRGB(IntPtr image, int id, AdjustType adjustType, int red, int green, int blue)
		{
			int[] by = { red, green, blue };
			return Channels(image, id, (c, v) => adjustType == AdjustType.Relative ? v + v * by[c] / 100 : v + by[c]);
		}

		/// <summary>
		/// Grey levels, then brightness and contrast in percent as Brightness and Contrast take them.
		/// </summary>
		internal static Result IX_ApplyGrayscaleStandard(IntPtr image, int id, int brightness, int contrast)
		{
			return Pass(image, id, x => Grey(Clamp(128 + (Lum(x) + brightness * 255 / 100 - 128) * (100 + contrast) / 100)));
		}

		/// <summary>
		/// Grey levels looked up in the modality table, then in the values-of-interest table (each
		/// when given; values past a table's end take its last entry).
		/// </summary>
		internal static Result IX_ApplyGrayscaleMedical(IntPtr image, int id, ref WorkerRecord medical, ref WorkerRecord modality, ref object modalityTable, int modalityCount, ref WorkerRecord valuesOfInterest, ref object valuesOfInterestTable, int valuesOfInterestCount)
		{
			int[] m = modalityCount > 0 ? (int[])modalityTable : null, v = valuesOfInterestCount > 0 ? (int[])valuesOfInterestTable : null;
			Func<int[], int, int> look = (t, i) => t == null ? i : t[Math.Max(0, Math.Min(i, t.Length - 1))];
			return Pass(image, id, x => Grey(Clamp(look(v, look(m, Lum(x))))));
		}

		/// <summary>
		/// Pixels whose red, green and blue each lie between those of the two colours (Win32 values)
		/// take the replacement colour.
		/// </summary>
		internal static Result IX_ReplaceColors(IntPtr image, int id, int fromColor, int toColor, int replacementColor)
		{
			Color lo = ColorTranslator.FromWin32(fromColor), hi = ColorTranslator.FromWin32(toColor), to = ColorTranslator.FromWin32(replacementColor);
			return Pass(image, id, x => x.R >= lo.R && x.R <= hi.R && x.G >= lo.G && x.G <= hi.G && x.B >= lo.B && x.B <= hi.B ? Color.FromArgb(x.A, to) : x);
		}

		internal static Result IX_ColorCount(IntPtr image, int id, int color, ref uint count)
		{
			int rgb = ColorTranslator.FromWin32(color).ToArgb() & 0xFFFFFF;
			uint n = 0;
			Result r = Count(image, id, v => { if ((v & 0xFFFFFF) == rgb) n++; });
			count = n;
			return r;
		}

		internal static Result IX_UniqueColors(IntPtr image, int id, ref uint count)
		{
			HashSet<int> colors = new HashSet<int>();
			Result r = Count(image, id, v => colors.Add(v & 0xFFFFFF));
			count = (uint)colors.Count;
			return r;
		}

		internal static Result IX_RGBColorCount(IntPtr image, int id, int[] redCounts, int[] greenCounts, int[] blueCounts)
		{
			return Count(image, id, v => { redCounts[v >> 16 & 255]++; greenCounts[v >> 8 & 255]++; blueCounts[v & 255]++; });
		}

		/// <summary>
		/// Flips or mirrors the image, or only the area when one is enabled.
		/// </summary>
		private static Result Turn(IntPtr image, int id, RotateFlipType turn)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			Bitmap bitmap;
			Rectangle a = Rectangle.Intersect(p.area, new Rectangle(Point.Empty, b.bitmap.Size));
			if (!p.areaEnabled || a.IsEmpty)
			{
				bitmap = Copy(b.bitmap);
				bitmap.RotateFlip(turn);
			}
			else
			{
				// The turned area's pixels are copied in: a SourceCopy draw clears the rest under libgdiplus.
				bitmap = Editable(b.bitmap);
				int[] px = Read(bitmap);
				using (Bitmap part = bitmap.Clone(a, bitmap.PixelFormat))
				{
					part.RotateFlip(turn);
					int[] turned = Read(part);
					for (int y = 0; y < a.Height; y++)
						Array.Copy(turned, y * a.Width, px, (a.Y + y) * bitmap.Width + a.X, a.Width);
				}
				Write(bitmap, px);
			}
			return Done(b, p, bitmap);
		}

		internal static Result IX_Flip(IntPtr image, int id) { return Turn(image, id, RotateFlipType.RotateNoneFlipY); }
		internal static Result IX_Mirror(IntPtr image, int id) { return Turn(image, id, RotateFlipType.RotateNoneFlipX); }

		/// <summary>
		/// Turns the image clockwise by the angle. Right angles turn the pixels as they are; other
		/// angles make the image as large as the turned one, the corners filled with the background
		/// colour.
		/// </summary>
		internal static Result IX_Rotate(IntPtr image, int id, double angle)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			double a = (angle % 360 + 360) % 360;
			Bitmap bitmap;
			if (a % 90 == 0)
			{
				bitmap = Copy(b.bitmap);
				bitmap.RotateFlip(a == 90 ? RotateFlipType.Rotate90FlipNone : a == 180 ? RotateFlipType.Rotate180FlipNone : a == 270 ? RotateFlipType.Rotate270FlipNone : RotateFlipType.RotateNoneFlipNone);
			}
			else
			{
				int w = b.bitmap.Width, h = b.bitmap.Height;
				double sin = Math.Abs(Math.Sin(a * Math.PI / 180)), cos = Math.Abs(Math.Cos(a * Math.PI / 180));
				bitmap = new Bitmap((int)Math.Ceiling(w * cos + h * sin), (int)Math.Ceiling(w * sin + h * cos), IsIndexed(b.bitmap) ? PixelFormat.Format24bppRgb : b.bitmap.PixelFormat);
				using (Graphics g = Graphics.FromImage(bitmap))
				{
					g.Clear(ColorTranslator.FromWin32(p.backgroundColor));
					g.TranslateTransform(bitmap.Width / 2f, bitmap.Height / 2f);
					g.RotateTransform((float)a);
					g.DrawImage(b.bitmap, -w / 2f, -h / 2f, w, h);
				}
			}
			return Done(b, p, bitmap);
		}

		internal static Result IX_Crop(IntPtr image, int id, ProcessorRect rect)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			Rectangle crop = new Rectangle(rect.x, rect.y, rect.width, rect.height);
			if (!new Rectangle(Point.Empty, b.bitmap.Size).Contains(crop))
				return Result.ErrorCropping;
			return Done(b, p, b.bitmap.Clone(crop, b.bitmap.PixelFormat));
		}

		/// <summary>
		/// Draws the source into the rectangle with bicubic interpolation, the edges mirrored so they
		/// do not fade.
		/// </summary>
		private static void Draw(Graphics g, Bitmap source, Rectangle to)
		{
			g.InterpolationMode = InterpolationMode.HighQualityBicubic;
			using (ImageAttributes ia = new ImageAttributes())
			{
				ia.SetWrapMode(WrapMode.TileFlipXY);
				g.DrawImage(source, to, 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, ia);
			}
		}

		/// <summary>
		/// Bicubic resampling to the new size (the resize type, grey scaling and black preserving
		/// are the engine's own and not rebuilt). Indexed images come out at 24 bits per pixel.
		/// </summary>
		internal static Result IX_Resize(IntPtr image, int id, Size newSize, ResizeType resizeType, bool scaleToGray, bool preserveBlack)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			if (newSize.Width < 1 || newSize.Height < 1) return Result.ErrorInvalidOption;
			Bitmap bitmap = new Bitmap(newSize.Width, newSize.Height, IsIndexed(b.bitmap) ? PixelFormat.Format24bppRgb : b.bitmap.PixelFormat);
			using (Graphics g = Graphics.FromImage(bitmap))
				Draw(g, b.bitmap, new Rectangle(Point.Empty, newSize));
			return Done(b, p, bitmap);
		}

		/// <summary>
		/// Fills the image (or the area) with copies of itself scaled to the tile size.
		/// </summary>
		internal static Result IX_Tile(IntPtr image, int id, Size tileSize)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			Bitmap bitmap = Editable(b.bitmap);
			Rectangle a = p.areaEnabled ? p.area : new Rectangle(Point.Empty, bitmap.Size);
			Rectangle clip = Rectangle.Intersect(a, new Rectangle(Point.Empty, bitmap.Size));
			int[] px = Read(bitmap), t;
			using (Bitmap tile = new Bitmap(tileSize.Width, tileSize.Height, PixelFormat.Format32bppArgb))
			{
				using (Graphics g = Graphics.FromImage(tile))
					Draw(g, b.bitmap, new Rectangle(Point.Empty, tileSize));
				t = Read(tile);
			}
			// Each pixel of the area takes the tile's pixel at its place, as SourceCopy draws would.
			for (int y = clip.Y; y < clip.Bottom; y++)
				for (int x = clip.X; x < clip.Right; x++)
					px[y * bitmap.Width + x] = t[(y - a.Y) % tileSize.Height * tileSize.Width + (x - a.X) % tileSize.Width];
			return Done(b, p, Write(bitmap, px));
		}

		/// <summary>
		/// Lays the source over the image from its top left corner (or the area's): a source pixel
		/// lighter than the one under it goes in at percentHigh, a darker one at percentLow; pixels of
		/// the transparent colour (an OLE colour) are left out when asked. The merge size and style
		/// are the engine's own and not rebuilt.
		/// </summary>
		internal static Result IX_Merge(IntPtr image, IntPtr source, int id, MergeSize mergeSize, MergeStyle mergeStyle, bool transparent, int transparentColor, int percentHigh, int percentLow)
		{
			ImageBuffer b, s = Buf(source);
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			if (s == null) return Result.ErrorInvalidHandle;
			if (s.bitmap == null) return Result.ErrorNoImage;
			Bitmap bitmap = Editable(b.bitmap);
			int[] px = Read(bitmap), src = Read(s.bitmap);
			int w = bitmap.Width, sw = s.bitmap.Width, key = ColorTranslator.FromOle(transparentColor).ToArgb() & 0xFFFFFF;
			Point at = p.areaEnabled ? p.area.Location : Point.Empty;
			for (int y = Math.Max(0, -at.Y); y < s.bitmap.Height && y + at.Y < bitmap.Height; y++)
				for (int x = Math.Max(0, -at.X); x < sw && x + at.X < w; x++)
				{
					Color c = Color.FromArgb(src[y * sw + x]), d = Color.FromArgb(px[(y + at.Y) * w + x + at.X]);
					if (transparent && (c.ToArgb() & 0xFFFFFF) == key)
						continue;
					int k = Lum(c) > Lum(d) ? percentHigh : percentLow;
					px[(y + at.Y) * w + x + at.X] = Color.FromArgb(d.A, d.R + (c.R - d.R) * k / 100, d.G + (c.G - d.G) * k / 100, d.B + (c.B - d.B) * k / 100).ToArgb();
				}
			return Done(b, p, Write(bitmap, px));
		}

		/// <summary>
		/// 24 bits per pixel, or an indexed depth: 8 bits with a palette of 8 reds, 8 greens and 4
		/// blues, 4 bits with the 16 colours GDI+ gives (nearest colour), 1 bit black and white at
		/// half brightness. The palette and dither types are the engine's own and not rebuilt.
		/// </summary>
		internal static Result IX_ColorDepth(IntPtr image, int id, int bitsPerPixel, PaletteType paletteType, DitherType ditherType)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			if (bitsPerPixel == 24)
				return Done(b, p, To(b.bitmap, PixelFormat.Format24bppRgb));
			int[] px = Read(b.bitmap);
			Func<int, Color> palette = null;
			Func<Color, int> index = c => Lum(c) >= 128 ? 1 : 0;
			if (bitsPerPixel == 1)
				palette = i => i == 0 ? Color.Black : Color.White;
			else if (bitsPerPixel == 8)
			{
				palette = i => Color.FromArgb((i >> 5) * 255 / 7, (i >> 2 & 7) * 255 / 7, (i & 3) * 255 / 3);
				index = c => (c.R >> 5 << 5) | (c.G >> 5 << 2) | (c.B >> 6);
			}
			else
			{
				Color[] entries;
				using (Bitmap t = new Bitmap(1, 1, PixelFormat.Format4bppIndexed))
					entries = t.Palette.Entries;
				Dictionary<int, int> nearest = new Dictionary<int, int>();
				index = c =>
				{
					int best;
					if (!nearest.TryGetValue(c.ToArgb(), out best))
					{
						for (int i = 1; i < entries.Length; i++)
							if (Distance(entries[i], c) < Distance(entries[best], c))
								best = i;
						nearest[c.ToArgb()] = best;
					}
					return best;
				};
			}
			return Done(b, p, Indexed(b.bitmap.Width, b.bitmap.Height, bitsPerPixel, palette, Array.ConvertAll(px, v => index(Color.FromArgb(v)))));
		}

		/// <summary>
		/// Black and white at the grey level midway between the two thresholds; the mode, grid,
		/// eccentricity, contrast factor and blur are the engine's own and not rebuilt.
		/// </summary>
		internal static Result IX_Binarize(IntPtr image, int id, BinarizeMode mode, int lowThreshold, int highThreshold, int gridAngle, int gridPitch, int eccentricity, int lceFactor, BinarizeBlur blur)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			int t = (lowThreshold + highThreshold) / 2;
			int[] index = Array.ConvertAll(Read(b.bitmap), v => Lum(Color.FromArgb(v)) > t ? 1 : 0);
			return Done(b, p, Indexed(b.bitmap.Width, b.bitmap.Height, 1, i => i == 0 ? Color.Black : Color.White, index));
		}

		/// <summary>
		/// Red, green, blue and alpha planes, or cyan, magenta, yellow and black, as 8-bit grey
		/// HBITMAPs.
		/// </summary>
		internal static Result IX_ColorSeparation(IntPtr image, int id, SeparationType type, out IntPtr plane1, out IntPtr plane2, out IntPtr plane3, out IntPtr plane4)
		{
			ImageBuffer b;
			ProcessorState p;
			plane1 = plane2 = plane3 = plane4 = IntPtr.Zero;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			int[] px = Read(b.bitmap);
			IntPtr[] planes = new IntPtr[4];
			for (int k = 0; k < 4; k++)
			{
				int[] v = Array.ConvertAll(px, x =>
				{
					Color c = Color.FromArgb(x);
					int max = Math.Max(c.R, Math.Max(c.G, c.B));
					int[] argb = { c.R, c.G, c.B, c.A };
					return type == SeparationType.Cmyk ? (k == 3 ? 255 - max : max == 0 ? 0 : (max - argb[k]) * 255 / max) : argb[k];
				});
				using (Bitmap plane = Indexed(b.bitmap.Width, b.bitmap.Height, 8, Grey, v))
					planes[k] = plane.GetHbitmap();
			}
			plane1 = planes[0];
			plane2 = planes[1];
			plane3 = planes[2];
			plane4 = planes[3];
			int reported = 0;
			Progress(p, 100, ref reported);
			return Result.Success;
		}

		/// <summary>
		/// The image made again from its planes, as ColorSeparation gives them; 32 bits per pixel
		/// when an alpha plane comes with Argb, else 24.
		/// </summary>
		private static Result Join(IntPtr image, int id, JoinType type, int w, int h, byte[][] planes)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r == Result.ErrorNoImage) r = Result.Success;
			if (r != Result.Success) return r;
			int[] px = new int[w * h];
			for (int i = 0; i < px.Length; i++)
				if (type == JoinType.Cmyk)
				{
					int k = 255 - planes[3][i];
					px[i] = Color.FromArgb((255 - planes[0][i]) * k / 255, (255 - planes[1][i]) * k / 255, (255 - planes[2][i]) * k / 255).ToArgb();
				}
				else
					px[i] = Color.FromArgb(planes[3] == null ? 255 : planes[3][i], planes[0][i], planes[1][i], planes[2][i]).ToArgb();
			Bitmap bitmap = new Bitmap(w, h, planes[3] != null && type == JoinType.Argb ? PixelFormat.Format32bppArgb : PixelFormat.Format24bppRgb);
			if (b.info.pages == 0) b.info.pages = 1;
			return Done(b, p, Write(bitmap, px));
		}

		internal static Result IX_ColorJoin(IntPtr image, int id, JoinType type, int width, int height, int stride, IntPtr plane1, IntPtr plane2, IntPtr plane3, IntPtr plane4)
		{
			IntPtr[] handles = { plane1, plane2, plane3, plane4 };
			return Join(image, id, type, width, height, Array.ConvertAll(handles, h => h == IntPtr.Zero ? null : Plane(width, height, stride, h)));
		}

		internal static Result IX_ColorJoinHandle(IntPtr image, int id, JoinType type, IntPtr plane1, IntPtr plane2, IntPtr plane3, IntPtr plane4)
		{
			IntPtr[] handles = { plane1, plane2, plane3, plane4 };
			Size size = Size.Empty, each;
			byte[][] planes = new byte[4][];
			for (int k = 0; k < 4; k++)
				if (handles[k] != IntPtr.Zero)
				{
					planes[k] = Plane(handles[k], out each);
					if (k > 0 && each != size) return Result.ErrorInvalidOption;
					size = each;
				}
			return Join(image, id, type, size.Width, size.Height, planes);
		}

		/// <summary>
		/// Sets each pixel's alpha from f(pixel index, alpha); the image becomes 32 bits per pixel
		/// with alpha.
		/// </summary>
		private static Result Alpha(IntPtr image, int id, Func<int, int, int> f)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			int[] px = Read(b.bitmap);
			for (int i = 0; i < px.Length; i++)
				px[i] = (px[i] & 0xFFFFFF) | f(i, px[i] >> 24 & 255) << 24;
			return Done(b, p, Write(new Bitmap(b.bitmap.Width, b.bitmap.Height, PixelFormat.Format32bppArgb), px));
		}

		private static Result AlphaPlane(IntPtr image, int id, Size size, byte[] plane)
		{
			ImageBuffer b = Buf(image);
			if (b != null && b.bitmap != null && b.bitmap.Size != size) return Result.ErrorInvalidOption;
			return Alpha(image, id, (i, a) => plane[i]);
		}

		internal static Result IX_AlphaAdd(IntPtr image, int id, int width, int height, int stride, IntPtr scan0) { return AlphaPlane(image, id, new Size(width, height), Plane(width, height, stride, scan0)); }

		internal static Result IX_AlphaAddHandle(IntPtr image, int id, IntPtr plane)
		{
			if (plane == IntPtr.Zero) return Result.ErrorInvalidHandle;
			Size size;
			byte[] values = Plane(plane, out size);
			return AlphaPlane(image, id, size, values);
		}

		/// <summary>
		/// The alpha as an 8-bit grey HBITMAP (opaque for an image without alpha); its palette goes
		/// with it, so no palette handle is given.
		/// </summary>
		internal static Result IX_AlphaBitmapReturn(IntPtr image, int id, out IntPtr plane, out IntPtr palette)
		{
			ImageBuffer b;
			ProcessorState p;
			plane = palette = IntPtr.Zero;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			using (Bitmap bitmap = Indexed(b.bitmap.Width, b.bitmap.Height, 8, Grey, Array.ConvertAll(Read(b.bitmap), v => v >> 24 & 255)))
				plane = bitmap.GetHbitmap();
			return Result.Success;
		}

		internal static Result IX_AlphaRemove(IntPtr image, int id)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			return Done(b, p, Write(new Bitmap(b.bitmap.Width, b.bitmap.Height, PixelFormat.Format24bppRgb), Read(b.bitmap)));
		}

		internal static Result IX_AlphaSet(IntPtr image, int id, int x, int y, byte value)
		{
			ImageBuffer b = Buf(image);
			if (b != null && b.bitmap != null && (x < 0 || y < 0 || x >= b.bitmap.Width || y >= b.bitmap.Height)) return Result.ErrorInvalidOption;
			return Alpha(image, id, (i, a) => i == y * b.bitmap.Width + x ? value : a);
		}

		internal static Result IX_AlphaGet(IntPtr image, int id, int x, int y, out byte value)
		{
			ImageBuffer b;
			ProcessorState p;
			value = 0;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			if (x < 0 || y < 0 || x >= b.bitmap.Width || y >= b.bitmap.Height) return Result.ErrorInvalidOption;
			value = b.bitmap.GetPixel(x, y).A;
			return Result.Success;
		}

		internal static Result IX_AlphaInvert(IntPtr image, int id) { return Alpha(image, id, (i, a) => 255 - a); }
		internal static Result IX_AlphaFill(IntPtr image, int id, byte value) { return Alpha(image, id, (i, a) => value); }

		/// <summary>
		/// Lays the image over the colour (an OLE colour) by its alpha; the result has no alpha.
		/// </summary>
		internal static Result IX_AlphaFlatten(IntPtr image, int id, int color)
		{
			ImageBuffer b;
			ProcessorState p;
			Result r = Get(image, id, out b, out p);
			if (r != Result.Success) return r;
			Color under = ColorTranslator.FromOle(color);
			int[] px = Array.ConvertAll(Read(b.bitmap), v =>
			{
				Color c = Color.FromArgb(v);
				return Color.FromArgb((c.R * c.A + under.R * (255 - c.A)) / 255, (c.G * c.A + under.G * (255 - c.A)) / 255, (c.B * c.A + under.B * (255 - c.A)) / 255).ToArgb();
			});
			return Done(b, p, Write(new Bitmap(b.bitmap.Width, b.bitmap.Height, PixelFormat.Format24bppRgb), px));
		}
		#endregion

		#region The engine's own filters and clean-ups: they succeed and leave the pixels
		internal static Result IX_AutoContrast(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AutoLevel(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AdjustHSL(IntPtr image, int id, AdjustType adjustType, int hue, int saturation, int luminance) { return Result.Success; }
		internal static Result IX_AutoCrop(IntPtr image, int id, float percentCrop, Point border) { return Result.Success; }
		internal static Result IX_CropBorder(IntPtr image, int id, float percentToCrop, CropType cropType) { return Result.Success; }
		internal static Result IX_Blend(IntPtr image, int id, int blendPercent) { return Result.Success; }
		internal static Result IX_Buttonize(IntPtr image, int id, ButtonStyle style, int bevelWidth, int bevelIntensity) { return Result.Success; }
		internal static Result IX_Blur(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Diffuse(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Dilate(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Despeckle(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Deskew(IntPtr image, int id, DeskewType deskewType) { return Result.Success; }
		internal static Result IX_Emboss(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Equalize(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Erode(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_MotionBlur(IntPtr image, int id, int intensity, int velocityX, int velocityY) { return Result.Success; }
		internal static Result IX_Median(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Mosaic(IntPtr image, int id, int blockSize) { return Result.Success; }
		internal static Result IX_Noise(IntPtr image, int id, int frequency, int intensity) { return Result.Success; }
		internal static Result IX_Outline(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Parabolic(IntPtr image, int id, ParabolicType type) { return Result.Success; }
		internal static Result IX_Perspective(IntPtr image, int id, PerspectiveType type, int percent) { return Result.Success; }
		internal static Result IX_Pinch(IntPtr image, int id, int intensity) { return Result.Success; }
		internal static Result IX_Posterize(IntPtr image, int id, int levels) { return Result.Success; }
		internal static Result IX_PolynomialWarp(IntPtr image, int id, Point point1, Point point2, Point point3, Point point4) { return Result.Success; }
		internal static Result IX_RemoveDust(IntPtr image, int id, int threshold, int filterAdjustment, int smoothingAdjustment, DefectType defectType) { return Result.Success; }
		internal static Result IX_RemoveScratches(IntPtr image, int id, Point start, Point end, int lineWidth, int threshold, int filterAdjustment, int smoothingAdjustment, DefectType defectType) { return Result.Success; }
		internal static Result IX_RemoveRedeye(IntPtr image, int id, RedeyePrecision precision, RedeyeShade shade, RedeyeGlare glare) { return Result.Success; }
		internal static Result IX_AutoRemoveRedeye(IntPtr image, int id, RedeyeShade shade, RedeyeGlare glare, bool useRectangles) { return Result.Success; }
		internal static Result IX_AddRedeyeRectangle(IntPtr image, int id, out int index, int x, int y, int width, int height, int confidence) { index = 0; return Result.Success; }
		internal static Result IX_GetRedeyeTotalCount(IntPtr image, int id, out int count) { count = 0; return Result.Success; }
		internal static Result IX_GetRedeyeRectangle(IntPtr image, int id, int index, out int x, out int y, out int width, out int height, out int confidence) { x = y = width = height = confidence = 0; return Result.Success; }
		internal static Result IX_DeleteAllRedeyeRectangles(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_Ripple(IntPtr image, int id, int frequency, int intensity, RippleDirection direction) { return Result.Success; }
		internal static Result IX_Sharpen(IntPtr image, int id, int intensity, SharpenFilter filter) { return Result.Success; }
		internal static Result IX_Soften(IntPtr image, int id, int intensity, SoftenFilter filter) { return Result.Success; }
		internal static Result IX_Solarize(IntPtr image, int id, int threshold) { return Result.Success; }
		internal static Result IX_Swirl(IntPtr image, int id, double degrees) { return Result.Success; }
		internal static Result IX_Twist(IntPtr image, int id, int blockSize, TwistRotation rotation) { return Result.Success; }
		internal static Result IX_Unsharpen(IntPtr image, int id, int intensity, UnsharpenFilter filter) { return Result.Success; }
		internal static Result IX_Matrix(IntPtr image, int id, short[] matrix, short divisor, short bias) { return Result.Success; }
		internal static Result IX_AutoBinarize(IntPtr image, int id, out BinarizeMode mode, out int lowThreshold, out int highThreshold, out int gridAngle, out int gridPitch, out int eccentricity, out int lceFactor, out BinarizeBlur blur) { mode = 0; blur = 0; lowThreshold = highThreshold = gridAngle = gridPitch = eccentricity = lceFactor = 0; return Result.Success; }
		internal static Result IX_AutoBinarize2(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_GetIPRotationAngle(IntPtr image, int id, out double value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPConfidence(IntPtr image, int id, out short value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPVariation(IntPtr image, int id, out short value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPImageWasModified(IntPtr image, int id, out bool value) { value = false; return Result.Success; }
		internal static Result IX_GetIPCountOfLinesFound(IntPtr image, int id, out int value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPCountOfObjectsFound(IntPtr image, int id, out int value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPCountOfSpecsFound(IntPtr image, int id, out int value) { value = 0; return Result.Success; }
		internal static Result IX_GetIPBlankPageDetected(IntPtr image, int id, out bool value) { value = false; return Result.Success; }
		internal static Result IX_DocumentDeskew(IntPtr image, int id, double minimumAngle, short minimumConfidence, int padColor, bool maintainOriginalSize, short quality) { return Result.Success; }
		internal static Result IX_DocumentDespeckle(IntPtr image, int id, short speckWidth, short speckHeight) { return Result.Success; }
		internal static Result IX_DocumentLineRemoval(IntPtr image, int id, int minLength, short maxThickness, double minAspectRatio, short maxGap, short maxCharRepairSize) { return Result.Success; }
		internal static Result IX_DocumentDilate(IntPtr image, int id, short amount, EnhancementDirection direction) { return Result.Success; }
		internal static Result IX_DocumentErode(IntPtr image, int id, short amount, EnhancementDirection direction) { return Result.Success; }
		internal static Result IX_DocumentZoomSmooth(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_DocumentShear(IntPtr image, int id, double angle, int padColor, ShearType shearType) { return Result.Success; }
		internal static Result IX_DocumentBlobRemoval(IntPtr image, int id, Rectangle area, int minPixelCount, int maxPixelCount, short minDensity) { return Result.Success; }
		internal static Result IX_DocumentBlankPageDetect(IntPtr image, int id, int margin, int minObjectDimension, int gapFill, bool ignoreBorder) { return Result.Success; }
		internal static Result IX_DocumentBorderCrop(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AdjustColorBalance(IntPtr image, int id, short color, short red, short green, short blue) { return Result.Success; }
		internal static Result IX_AdjustLightness(IntPtr image, int id, short shadows, short highlights) { return Result.Success; }
		internal static Result IX_AutoColorBalance(IntPtr image, int id) { return Result.Success; }
		internal static Result IX_AutoLightness(IntPtr image, int id) { return Result.Success; }
		#endregion
	}
}
