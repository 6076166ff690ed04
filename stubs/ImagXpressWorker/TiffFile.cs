// Stand-in for the native imaging engine behind Drarivan.ImagXpressSdk: its TIFF
// container. libgdiplus under Mono writes neither indexed nor multi-page TIFFs and keeps no tags,
// so the stand-in reads, splices and writes TIFF pages itself: pages it wrote (uncompressed strips)
// are decoded here, any other page is cut out into a one-page file for GDI+ to decode.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;

namespace Drarivan.ImagXpressSdk
{
	internal sealed class TiffEntry
	{
		internal ushort Type;
		internal byte[] Value; // little-endian
	}

	/// <summary>
	/// One TIFF page: its directory entries and its strips or tiles.
	/// </summary>
	internal sealed class TiffPage
	{
		internal SortedDictionary<ushort, TiffEntry> Entries = new SortedDictionary<ushort, TiffEntry>();
		internal List<byte[]> Blocks = new List<byte[]>();
		internal bool Tiled;
	}

	internal static class TiffFile
	{
		private static readonly int[] Sizes = { 0, 1, 1, 2, 4, 8, 1, 1, 2, 4, 8, 4, 8, 4 };
		// Entries that point at other structures of the file; a rewritten file cannot keep them.
		private static readonly ushort[] Pointers = { 288, 289, 330, 513, 514, 34665, 34853, 40965 };

		internal static int SizeOf(int type)
		{
			return (type > 0 && type < Sizes.Length) ? Sizes[type] : 0;
		}

		internal static bool IsTiff(byte[] d, int length)
		{
			return length >= 8 && ((d[0] == 'I' && d[1] == 'I' && d[2] == 42 && d[3] == 0) || (d[0] == 'M' && d[1] == 'M' && d[2] == 0 && d[3] == 42));
		}

		internal static List<TiffPage> Read(byte[] d)
		{
			bool be = d[0] == 'M';
			Func<long, int, uint> u = (o, n) =>
			{
				uint v = 0;
				for (int i = 0; i < n; i++)
					v = be ? (v << 8) | d[o + i] : v | (uint)d[o + i] << (8 * i);
				return v;
			};
			List<TiffPage> pages = new List<TiffPage>();
			HashSet<long> seen = new HashSet<long>();
			long ifd = u(4, 4);
			while (ifd != 0 && ifd + 2 <= d.Length && seen.Add(ifd))
			{
				int n = (int)u(ifd, 2);
				TiffPage p = new TiffPage();
				for (int i = 0; i < n; i++)
				{
					long e = ifd + 2 + 12 * i;
					ushort tag = (ushort)u(e, 2), type = (ushort)u(e + 2, 2);
					long size = SizeOf(type), len = size * u(e + 4, 4);
					long at = len <= 4 ? e + 8 : u(e + 8, 4);
					if (size == 0 || at + len > d.Length)
						continue;
					byte[] v = new byte[len];
					Array.Copy(d, at, v, 0, len);
					int unit = (type == 5 || type == 10) ? 4 : (int)size;
					if (be && unit > 1)
						for (int k = 0; k + unit <= len; k += unit)
							Array.Reverse(v, k, unit);
					p.Entries[tag] = new TiffEntry { Type = type, Value = v };
				}
				p.Tiled = p.Entries.ContainsKey(324);
				uint[] offsets = Numbers(p, p.Tiled ? (ushort)324 : (ushort)273), counts = Numbers(p, p.Tiled ? (ushort)325 : (ushort)279);
				for (int k = 0; k < offsets.Length && k < counts.Length; k++)
				{
					byte[] block = new byte[Math.Max(0, Math.Min(counts[k], d.Length - (long)offsets[k]))];
					Array.Copy(d, offsets[k], block, 0, block.Length);
					p.Blocks.Add(block);
				}
				foreach (ushort tag in Pointers)
					p.Entries.Remove(tag);
				pages.Add(p);
				ifd = u(ifd + 2 + 12 * n, 4);
			}
			if (pages.Count == 0)
				throw new ArgumentException("No TIFF page.");
			return pages;
		}

		internal static byte[] Write(IList<TiffPage> pages)
		{
			MemoryStream o = new MemoryStream();
			BinaryWriter w = new BinaryWriter(o);
			w.Write(new byte[] { (byte)'I', (byte)'I', 42, 0, 0, 0, 0, 0 });
			long link = 4;
			foreach (TiffPage p in pages)
			{
				uint[] offsets = new uint[p.Blocks.Count], counts = new uint[p.Blocks.Count];
				for (int k = 0; k < p.Blocks.Count; k++)
				{
					Align(w);
					offsets[k] = (uint)o.Position;
					counts[k] = (uint)p.Blocks[k].Length;
					w.Write(p.Blocks[k]);
				}
				SortedDictionary<ushort, TiffEntry> entries = new SortedDictionary<ushort, TiffEntry>(p.Entries);
				entries[p.Tiled ? (ushort)324 : (ushort)273] = Entry(4, offsets);
				entries[p.Tiled ? (ushort)325 : (ushort)279] = Entry(4, counts);
				Dictionary<ushort, uint> at = new Dictionary<ushort, uint>();
				foreach (KeyValuePair<ushort, TiffEntry> e in entries)
				{
					if (e.Value.Value.Length <= 4)
						continue;
					Align(w);
					at[e.Key] = (uint)o.Position;
					w.Write(e.Value.Value);
				}
				Align(w);
				long ifd = o.Position;
				o.Position = link;
				w.Write((uint)ifd);
				o.Position = ifd;
				w.Write((ushort)entries.Count);
				foreach (KeyValuePair<ushort, TiffEntry> e in entries)
				{
					w.Write(e.Key);
					w.Write(e.Value.Type);
					w.Write((uint)(e.Value.Value.Length / SizeOf(e.Value.Type)));
					if (e.Value.Value.Length > 4)
						w.Write(at[e.Key]);
					else
					{
						w.Write(e.Value.Value);
						w.Write(new byte[4 - e.Value.Value.Length]);
					}
				}
				link = o.Position;
				w.Write(0u);
			}
			return o.ToArray();
		}

		private static void Align(BinaryWriter w)
		{
			if ((w.BaseStream.Position & 1) != 0)
				w.Write((byte)0);
		}

		internal static TiffEntry Entry(ushort type, Array values)
		{
			byte[] v = new byte[Buffer.ByteLength(values)];
			Buffer.BlockCopy(values, 0, v, 0, v.Length);
			return new TiffEntry { Type = type, Value = v };
		}

		/// <summary>
		/// The values of a Short or Long entry; empty when the page has none.
		/// </summary>
		internal static uint[] Numbers(TiffPage p, ushort tag)
		{
			TiffEntry e;
			if (!p.Entries.TryGetValue(tag, out e) || (e.Type != 3 && e.Type != 4))
				return new uint[0];
			uint[] r = new uint[e.Value.Length / SizeOf(e.Type)];
			for (int i = 0; i < r.Length; i++)
				r[i] = e.Type == 3 ? BitConverter.ToUInt16(e.Value, 2 * i) : BitConverter.ToUInt32(e.Value, 4 * i);
			return r;
		}

		internal static int Number(TiffPage p, ushort tag, int missing)
		{
			uint[] v = Numbers(p, tag);
			return v.Length > 0 ? (int)v[0] : missing;
		}

		internal static Compression CompressionOf(TiffPage p)
		{
			switch (Number(p, 259, 1))
			{
				case 1: return Compression.NoCompression;
				case 2: return Compression.Rle;
				case 3: return Compression.Group3;
				case 4: return Compression.Group4;
				case 5: return Compression.Lzw;
				case 6: case 7: return Compression.Jpeg;
				case 8: case 32946: return Compression.Deflate;
				case 32773: return Compression.PackBits;
				default: return Compression.Unknown;
			}
		}

		internal static int BitsPerPixel(TiffPage p)
		{
			int bits = 0;
			foreach (uint b in Numbers(p, 258))
				bits += (int)b;
			return bits == 0 ? 1 : bits;
		}

		/// <summary>
		/// XResolution, YResolution and ResolutionUnit; centimeters are given as millimeters.
		/// </summary>
		internal static ResolutionData ResolutionOf(TiffPage p)
		{
			ResolutionData r = new ResolutionData();
			r.units = GraphicsUnit.Inch;
			r.x = Rational(p, 282);
			r.y = Rational(p, 283);
			if (Number(p, 296, 2) == 3)
			{
				r.units = GraphicsUnit.Millimeter;
				r.x /= 10;
				r.y /= 10;
			}
			return r;
		}

		private static float Rational(TiffPage p, ushort tag)
		{
			TiffEntry e;
			if (!p.Entries.TryGetValue(tag, out e) || e.Type != 5 || e.Value.Length < 8)
				return 0;
			uint den = BitConverter.ToUInt32(e.Value, 4);
			return den == 0 ? 0 : (float)BitConverter.ToUInt32(e.Value, 0) / den;
		}

		/// <summary>
		/// One uncompressed page of the bitmap's pixels in strips of 1, 4 or 8 bit indexed, 24 bit RGB
		/// or 32 bit RGBA samples; other pixel formats are written as 24 bit.
		/// </summary>
		internal static TiffPage FromBitmap(Bitmap bitmap, ResolutionData res)
		{
			PixelFormat pf = bitmap.PixelFormat;
			int bpp = pf == PixelFormat.Format1bppIndexed ? 1 : pf == PixelFormat.Format4bppIndexed ? 4 : pf == PixelFormat.Format8bppIndexed ? 8 : pf == PixelFormat.Format32bppArgb ? 32 : 24;
			Rectangle rect = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
			Bitmap src = (bpp != 24 || pf == PixelFormat.Format24bppRgb) ? bitmap : bitmap.Clone(rect, PixelFormat.Format24bppRgb);
			int rowBytes = (rect.Width * bpp + 7) / 8;
			byte[] data = new byte[rowBytes * rect.Height];
			BitmapData bd = src.LockBits(rect, ImageLockMode.ReadOnly, src.PixelFormat);
			for (int y = 0; y < rect.Height; y++)
				Marshal.Copy(new IntPtr(bd.Scan0.ToInt64() + (long)y * bd.Stride), data, y * rowBytes, rowBytes);
			src.UnlockBits(bd);
			if (src != bitmap)
				src.Dispose();
			int spp = bpp >= 24 ? bpp / 8 : 1;
			if (spp > 1)
				for (int i = 0; i + 2 < data.Length; i += spp)
				{
					byte b = data[i];
					data[i] = data[i + 2];
					data[i + 2] = b;
				}

			TiffPage p = new TiffPage();
			p.Blocks.Add(data);
			p.Entries[256] = Entry(4, new uint[] { (uint)rect.Width });
			p.Entries[257] = Entry(4, new uint[] { (uint)rect.Height });
			ushort[] bits = new ushort[spp];
			for (int i = 0; i < spp; i++)
				bits[i] = (ushort)(spp > 1 ? 8 : bpp);
			p.Entries[258] = Entry(3, bits);
			p.Entries[259] = Entry(3, new ushort[] { 1 });
			int photometric = spp > 1 ? 2 : 3;
			if (spp == 1)
			{
				Color[] pal = bitmap.Palette.Entries;
				if (bpp == 1 && pal.Length >= 2 && pal[0].ToArgb() == Color.Black.ToArgb() && pal[1].ToArgb() == Color.White.ToArgb())
					photometric = 1;
				else if (bpp == 1 && pal.Length >= 2 && pal[0].ToArgb() == Color.White.ToArgb() && pal[1].ToArgb() == Color.Black.ToArgb())
					photometric = 0;
				else
				{
					int n = 1 << bpp;
					ushort[] map = new ushort[3 * n];
					for (int i = 0; i < n && i < pal.Length; i++)
					{
						map[i] = (ushort)(pal[i].R * 257);
						map[n + i] = (ushort)(pal[i].G * 257);
						map[2 * n + i] = (ushort)(pal[i].B * 257);
					}
					p.Entries[320] = Entry(3, map);
				}
			}
			p.Entries[262] = Entry(3, new ushort[] { (ushort)photometric });
			p.Entries[277] = Entry(3, new ushort[] { (ushort)spp });
			p.Entries[278] = Entry(4, new uint[] { (uint)rect.Height });
			p.Entries[284] = Entry(3, new ushort[] { 1 });
			if (spp == 4)
				p.Entries[338] = Entry(3, new ushort[] { 2 });
			if (res.x > 0 && res.y > 0)
			{
				bool mm = res.units == GraphicsUnit.Millimeter;
				float f = mm ? 10 : 1;
				p.Entries[282] = Entry(5, new uint[] { (uint)Math.Round(res.x * f * 1000), 1000 });
				p.Entries[283] = Entry(5, new uint[] { (uint)Math.Round(res.y * f * 1000), 1000 });
				p.Entries[296] = Entry(3, new ushort[] { (ushort)(mm ? 3 : 2) });
			}
			return p;
		}

		/// <summary>
		/// Decodes an uncompressed page of the kinds FromBitmap writes (and grey pages); null for any
		/// other page, which GDI+ then decodes.
		/// </summary>
		internal static Bitmap ToBitmap(TiffPage p)
		{
			int w = Number(p, 256, 0), h = Number(p, 257, 0), bps = Number(p, 258, 1), spp = Number(p, 277, 1), photometric = Number(p, 262, -1);
			PixelFormat pf;
			if (spp == 1 && bps == 1 && photometric >= 0 && photometric <= 3)
				pf = PixelFormat.Format1bppIndexed;
			else if (spp == 1 && (bps == 4 || bps == 8) && photometric >= 0 && photometric <= 3 && photometric != 2)
				pf = bps == 4 ? PixelFormat.Format4bppIndexed : PixelFormat.Format8bppIndexed;
			else if (bps == 8 && photometric == 2 && (spp == 3 || spp == 4))
				pf = spp == 3 ? PixelFormat.Format24bppRgb : PixelFormat.Format32bppArgb;
			else
				return null;
			if (Number(p, 259, 1) != 1 || Number(p, 284, 1) != 1 || p.Tiled || w <= 0 || h <= 0)
				return null;
			MemoryStream all = new MemoryStream();
			foreach (byte[] block in p.Blocks)
				all.Write(block, 0, block.Length);
			byte[] data = all.ToArray();
			int rowBytes = (w * bps * spp + 7) / 8;
			if (data.Length < (long)rowBytes * h)
				return null;
			if (spp > 1)
				for (int i = 0; i + 2 < data.Length; i += spp)
				{
					byte b = data[i];
					data[i] = data[i + 2];
					data[i + 2] = b;
				}
			Bitmap bmp = new Bitmap(w, h, pf);
			BitmapData bd = bmp.LockBits(new Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, pf);
			for (int y = 0; y < h; y++)
				Marshal.Copy(data, y * rowBytes, new IntPtr(bd.Scan0.ToInt64() + (long)y * bd.Stride), rowBytes);
			bmp.UnlockBits(bd);
			if (spp == 1)
			{
				ColorPalette pal = bmp.Palette;
				int n = 1 << bps;
				uint[] map = Numbers(p, 320);
				for (int i = 0; i < n && i < pal.Entries.Length; i++)
				{
					int grey = i * 255 / (n - 1);
					if (photometric == 3 && map.Length >= 3 * n)
						pal.Entries[i] = Color.FromArgb((int)map[i] >> 8, (int)map[n + i] >> 8, (int)map[2 * n + i] >> 8);
					else
						pal.Entries[i] = photometric == 0 ? Color.FromArgb(255 - grey, 255 - grey, 255 - grey) : Color.FromArgb(grey, grey, grey);
				}
				bmp.Palette = pal;
			}
			return bmp;
		}
	}
}
