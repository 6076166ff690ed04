// Stand-in for the native imaging engine behind Drarivan.ImagXpressSdk: the bits of the
// file formats that libgdiplus leaves out. It writes no resolution into BMP, PNG or JPEG files and
// knows no JPEG comments, so they are read and written here; IPTC data sets are kept in the
// IPTC-NAA record layout (TIFF tag 33723).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;

namespace Drarivan.ImagXpressSdk
{
	internal static class Codec
	{
		private static int Big(byte[] d, int at, int n)
		{
			int v = 0;
			for (int i = 0; i < n; i++)
				v = (v << 8) | d[at + i];
			return v;
		}

		private static void PutBig(byte[] d, int at, int n, long v)
		{
			for (int i = n - 1; i >= 0; i--, v >>= 8)
				d[at + i] = (byte)v;
		}

		private static float Dpi(float value, GraphicsUnit units)
		{
			return units == GraphicsUnit.Millimeter ? value * 25.4f : value;
		}

		/// <summary>
		/// Sets the resolution in the BMP header, the JPEG JFIF header or a PNG pHYs chunk.
		/// </summary>
		internal static byte[] WriteResolution(byte[] d, ImageXFormat format, ResolutionData r)
		{
			if (r.x <= 0 || r.y <= 0)
				return d;
			float x = Dpi(r.x, r.units), y = Dpi(r.y, r.units);
			if (format == ImageXFormat.Bmp && d.Length > 46)
			{
				BitConverter.GetBytes((int)Math.Round(x / 0.0254)).CopyTo(d, 38);
				BitConverter.GetBytes((int)Math.Round(y / 0.0254)).CopyTo(d, 42);
			}
			else if (format == ImageXFormat.Jpeg && d.Length > 18 && d[2] == 0xFF && d[3] == 0xE0 && Encoding.ASCII.GetString(d, 6, 4) == "JFIF")
			{
				d[13] = 1;
				PutBig(d, 14, 2, (int)Math.Round(x));
				PutBig(d, 16, 2, (int)Math.Round(y));
			}
			else if (format == ImageXFormat.Png && d.Length > 33)
			{
				MemoryStream o = new MemoryStream();
				o.Write(d, 0, 33);
				byte[] chunk = new byte[21];
				PutBig(chunk, 0, 4, 9);
				Encoding.ASCII.GetBytes("pHYs").CopyTo(chunk, 4);
				PutBig(chunk, 8, 4, (long)Math.Round(x / 0.0254));
				PutBig(chunk, 12, 4, (long)Math.Round(y / 0.0254));
				chunk[16] = 1;
				PutBig(chunk, 17, 4, Crc(chunk, 4, 13));
				o.Write(chunk, 0, chunk.Length);
				for (int at = 33; at + 12 <= d.Length; )
				{
					int len = Big(d, at, 4) + 12;
					if (Encoding.ASCII.GetString(d, at + 4, 4) != "pHYs")
						o.Write(d, at, Math.Min(len, d.Length - at));
					at += len;
				}
				return o.ToArray();
			}
			return d;
		}

		/// <summary>
		/// Reads the resolution the same places hold; leaves it when the file has none.
		/// </summary>
		internal static void ReadResolution(byte[] d, int length, ImageXFormat format, ref ResolutionData r)
		{
			float x = 0, y = 0;
			if (format == ImageXFormat.Bmp && length > 46)
			{
				x = (float)(BitConverter.ToInt32(d, 38) * 0.0254);
				y = (float)(BitConverter.ToInt32(d, 42) * 0.0254);
			}
			else if (format == ImageXFormat.Jpeg && length > 18 && d[2] == 0xFF && d[3] == 0xE0 && Encoding.ASCII.GetString(d, 6, 4) == "JFIF" && d[13] != 0)
			{
				x = Big(d, 14, 2) * (d[13] == 2 ? 2.54f : 1);
				y = Big(d, 16, 2) * (d[13] == 2 ? 2.54f : 1);
			}
			else if (format == ImageXFormat.Png)
				for (int at = 8; at + 12 <= length; at += Big(d, at, 4) + 12)
					if (Encoding.ASCII.GetString(d, at + 4, 4) == "pHYs" && d[at + 16] == 1)
					{
						x = (float)(Big(d, at + 8, 4) * 0.0254);
						y = (float)(Big(d, at + 12, 4) * 0.0254);
						break;
					}
			if (x > 0 && y > 0)
				r = new ResolutionData { x = (float)Math.Round(x, 2), y = (float)Math.Round(y, 2), units = GraphicsUnit.Inch };
		}

		private static uint Crc(byte[] d, int at, int n)
		{
			uint c = 0xFFFFFFFF;
			for (int i = at; i < at + n; i++)
			{
				c ^= d[i];
				for (int k = 0; k < 8; k++)
					c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
			}
			return ~c;
		}

		/// <summary>
		/// The JPEG file's COM segments, in order.
		/// </summary>
		internal static List<string> JpegComments(byte[] d, int length)
		{
			List<string> comments = new List<string>();
			for (int at = 2; at + 4 <= length && d[at] == 0xFF && d[at + 1] != 0xDA; at += 2 + Big(d, at + 2, 2))
				if (d[at + 1] == 0xFE)
					comments.Add(Encoding.UTF8.GetString(d, at + 4, Math.Min(Big(d, at + 2, 2) - 2, length - at - 4)));
			return comments;
		}

		/// <summary>
		/// The JPEG file with its COM segments replaced by the comments, placed after the JFIF header.
		/// </summary>
		internal static byte[] WithJpegComments(byte[] d, List<string> comments)
		{
			MemoryStream o = new MemoryStream();
			o.Write(d, 0, 2);
			int at = 2;
			bool placed = false;
			for (; at + 4 <= d.Length && d[at] == 0xFF && d[at + 1] != 0xDA; at += 2 + Big(d, at + 2, 2))
			{
				if (!placed && d[at + 1] != 0xE0)
				{
					WriteComments(o, comments);
					placed = true;
				}
				if (d[at + 1] != 0xFE)
					o.Write(d, at, 2 + Big(d, at + 2, 2));
			}
			if (!placed)
				WriteComments(o, comments);
			o.Write(d, at, d.Length - at);
			return o.ToArray();
		}

		private static void WriteComments(MemoryStream o, List<string> comments)
		{
			foreach (string comment in comments)
			{
				byte[] text = Encoding.UTF8.GetBytes(comment);
				byte[] head = { 0xFF, 0xFE, 0, 0 };
				PutBig(head, 2, 2, text.Length + 2);
				o.Write(head, 0, 4);
				o.Write(text, 0, text.Length);
			}
		}

		/// <summary>
		/// IPTC data sets as IPTC-NAA records: 0x1C, record, data set, 2-byte length, field. A string
		/// field is written as UTF-8; read back, fields are bytes.
		/// </summary>
		internal static byte[] Iptc(List<ImageXIptcData> sets)
		{
			MemoryStream o = new MemoryStream();
			foreach (ImageXIptcData s in sets)
			{
				byte[] field = s.DataField is string ? Encoding.UTF8.GetBytes((string)s.DataField) : (s.DataField as byte[] ?? new byte[0]);
				byte[] head = { 0x1C, s.Record, s.DataSet, 0, 0 };
				PutBig(head, 3, 2, Math.Min(field.Length, 32767));
				o.Write(head, 0, 5);
				o.Write(field, 0, Math.Min(field.Length, 32767));
			}
			return o.ToArray();
		}

		internal static List<ImageXIptcData> Iptc(byte[] d)
		{
			List<ImageXIptcData> sets = new List<ImageXIptcData>();
			for (int at = 0; at + 5 <= d.Length && d[at] == 0x1C && (d[at + 3] & 0x80) == 0; )
			{
				int len = Math.Min(Big(d, at + 3, 2), d.Length - at - 5);
				byte[] field = new byte[len];
				Array.Copy(d, at + 5, field, 0, len);
				sets.Add(new ImageXIptcData(d[at + 1], d[at + 2], len, 0, field));
				at += 5 + len;
			}
			return sets;
		}
	}
}
