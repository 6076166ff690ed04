/*
 * Exercises the ImagXpress workspace and the ImageX image class end to end, using real files in a
 * per-test temp folder. It covers workspace options and licensing, loading pages from files,
 * streams, byte arrays and Bitmaps, saving in each format, page queries and edits, TIFF tags, IPTC
 * data and JPEG comments. It also covers drawing, undo, palettes, progress events, error mapping
 * and internet option copying. Picture makes a known test image and Pixels flattens any image to
 * ARGB ints, so round trips are checked by comparing arrays. Failures are checked through the
 * Result code carried by the thrown ImagXpressException or its subclass.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Net;
using System.Text;
using Drarivan.ImagXpressSdk;
using Xunit;

public class ImageXTests : IDisposable
{
	/// <summary>
	/// xUnit builds the class once per test, so each test gets its own workspace. Dispose releases
	/// that workspace and deletes the folder with everything the test wrote.
	/// </summary>
	private readonly ImagXpress ix = new ImagXpress();
	private readonly string dir = Path.Combine(Path.GetTempPath(), "ix-" + Guid.NewGuid().ToString("N"));

	public ImageXTests() { Directory.CreateDirectory(dir); }

	public void Dispose()
	{
		ix.Dispose();
		Directory.Delete(dir, true);
	}

	private string F(string name) { return Path.Combine(dir, name); }

	/// <summary>A 24 bit image with a red block on blue, made through GetGraphics.</summary>
	private ImageX Picture(int width, int height)
	{
		// Blue background with a red block half the image's size at (2,1): a 20×10 picture gets a
		// 10×5 block covering x 2–11 and y 1–5.
		ImageX image = new ImageX(ix, width, height, 24, Color.Blue);
		image.GetGraphics().FillRectangle(Brushes.Red, 2, 1, width / 2, height / 2);
		// A second GetGraphics throws until this release, as BitmapGraphicsCopyUndoAndPalette
		// shows.
		image.ReleaseGraphics();
		return image;
	}

	private static int[] Pixels(ImageX image)
	{
		using (Bitmap b = image.ToBitmap(false))
		{
			// Row-major order: pixel (x, y) is at y*Width + x, so in a 6×4 image (2,1) is at index
			// 8.
			int[] p = new int[b.Width * b.Height];
			for (int y = 0; y < b.Height; y++)
				for (int x = 0; x < b.Width; x++)
					p[y * b.Width + x] = b.GetPixel(x, y).ToArgb();
			return p;
		}
	}

	[Fact]
	public void WorkspaceSettingsAndLicence()
	{
		ImagXpress w = new ImagXpress();
		w.Debug = true;
		Assert.True(w.Debug);
		// Levels up to 2 are accepted; 3 is rejected with InvalidEnumArgumentException, not an
		// ImagXpressException.
		w.DebugErrorLevel = (DebugErrorLevel)2;
		Assert.Equal((DebugErrorLevel)2, w.DebugErrorLevel);
		Assert.Throws<InvalidEnumArgumentException>(() => w.DebugErrorLevel = (DebugErrorLevel)3);
		w.ProgressPercent = 25;
		Assert.Equal(25, w.ProgressPercent);
		// A zero step is refused and wrapped: the ImagXpressException carries ErrorInvalidOption
		// and keeps the original ArgumentOutOfRangeException inside.
		ImagXpressException e = Assert.Throws<ImagXpressException>(() => w.ProgressPercent = 0);
		Assert.Equal(Result.ErrorInvalidOption, e.Result);
		Assert.IsType<ArgumentOutOfRangeException>(e.InnerException);

		// Wrong unlock codes throw but leave the workspace in Evaluation status, where it keeps
		// working.
		e = Assert.Throws<ImagXpressException>(() => w.Licensing.UnlockRuntime(1, 2, 3, 4));
		Assert.Equal(Result.ErrorInvalidLicense, e.Result);
		Assert.Contains("Invalid License", e.Message);
		Assert.Throws<ImagXpressException>(() => w.Licensing.UnlockWeb("key"));
		Assert.Equal(LicenseStatus.Evaluation, w.Licensing.LicenseStatus);
		w.Licensing.EvaluationMode = EvaluationMode.Watermark;
		Assert.Equal(EvaluationMode.Watermark, w.Licensing.EvaluationMode);
		w.Licensing.LicenseEditionChoice = LicenseEditionType.ImagXpressStandard;
		Assert.Equal(LicenseEditionType.ImagXpressStandard, w.Licensing.LicenseEditionChoice);

		// The evaluation workspace works; the Standard edition is refused the metadata features.
		using (ImageX image = Picture(8, 4))
			Assert.Equal(Result.ErrorNoLicense, Assert.Throws<ImageXException>(() => new ImageX(w).Tags).Result);
		w.Dispose();
		// A disposed workspace can no longer create images.
		Assert.Throws<ImagXpressException>(() => new ImageX(w));
	}

	[Fact]
	public void LoadsFromFileStreamBytesAndBitmapByPage()
	{
		using (ImageX first = Picture(20, 10))
		using (ImageX second = Picture(6, 4))
		{
			SaveOptions multi = new SaveOptions();
			// With MultiPage on, the second save to the same file appends a page, so zero-based
			// page 1 holds the 6×4 image.
			multi.Tiff.MultiPage = true;
			first.Save(F("two.tif"), multi);
			second.Save(F("two.tif"), multi);
			int[] pixels = Pixels(second);

			using (ImageX f = ImageX.FromFile(ix, F("two.tif"), 1))
				Assert.Equal(pixels, Pixels(f));
			using (FileStream fs = File.OpenRead(F("two.tif")))
			using (ImageX s = ImageX.FromStream(ix, fs, 1))
				Assert.Equal(pixels, Pixels(s));
			// A MemoryStream loads the same way as a FileStream.
			using (ImageX m = ImageX.FromStream(ix, new MemoryStream(File.ReadAllBytes(F("two.tif"))), 1))
				Assert.Equal(pixels, Pixels(m));
			using (ImageX b = ImageX.FromByteArray(ix, File.ReadAllBytes(F("two.tif")), 1))
			{
				Assert.Equal(pixels, Pixels(b));
				// PageCount reports the whole file even though only page 1 was loaded.
				Assert.Equal(2, b.PageCount);
			}
			using (Bitmap bitmap = second.ToBitmap(false))
			using (ImageX fromBitmap = ImageX.FromBitmap(ix, bitmap))
				Assert.Equal(pixels, Pixels(fromBitmap));
		}

		// Page indexes start at 0, so 2 is past the end of a two-page file.
		ImageXException e = Assert.Throws<ImageXException>(() => ImageX.FromFile(ix, F("two.tif"), 2));
		Assert.Equal(Result.IMG_ERR_BAD_PAGE_NUMBER, e.Result);
		Assert.StartsWith("Invalid page number", e.Message);
		e = Assert.Throws<ImageXException>(() => ImageX.FromFile(ix, F("missing.tif")));
		Assert.Equal(Result.ErrorFileOpen, e.Result);
		// The file error keeps the IOException that caused it as its inner exception.
		Assert.IsType<IOException>(e.InnerException);
		Assert.Equal(Result.ErrorFormat, Assert.Throws<ImageXException>(() => ImageX.FromByteArray(ix, new byte[100])).Result);
		// A failure inside the stream's Read reaches the caller as it was thrown.
		Assert.Throws<InvalidDataException>(() => ImageX.FromStream(ix, new FailingStream()));
	}

	/// <summary>
	/// GetBuffer throws, so reading the MemoryStream's array directly would fail with a different
	/// exception. Getting InvalidDataException shows the loader went through Read and passed its
	/// exception on unwrapped.
	/// </summary>
	private class FailingStream : MemoryStream
	{
		public override byte[] GetBuffer() { throw new UnauthorizedAccessException(); }
		public override int Read(byte[] buffer, int offset, int count) { throw new InvalidDataException(); }
	}

	[Fact]
	public void SavesEachFormatToFileAndStream()
	{
		using (ImageX image = Picture(16, 8))
		{
			int[] pixels = Pixels(image);
			foreach (ImageXFormat format in new[] { ImageXFormat.Bmp, ImageXFormat.Png, ImageXFormat.Tiff, ImageXFormat.Jpeg, ImageXFormat.Gif })
			{
				string file = F("s." + format);
				SaveOptions options = new SaveOptions();
				options.Format = format;
				image.Save(file, options);
				MemoryStream ms = new MemoryStream();
				image.SaveStream(ms, format);
				// Saving the same format to a file and to a stream gives identical bytes.
				Assert.Equal(File.ReadAllBytes(file), ms.ToArray());
				using (ImageX back = ImageX.FromFile(ix, file))
				{
					Assert.Equal(format, back.Format);
					Assert.Equal(16, back.Width);
					// Only BMP, PNG and TIFF are compared pixel for pixel, and their default
					// resolution comes back as 100×100; JPEG and GIF are checked for format and
					// width only.
					if (format == ImageXFormat.Bmp || format == ImageXFormat.Png || format == ImageXFormat.Tiff)
					{
						Assert.Equal(pixels, Pixels(back));
						Assert.Equal(new SizeF(100, 100), back.Resolution.Dimensions);
					}
				}
			}
			// Without options, the format is taken from the .png extension.
			image.Save(F("byname.png"));
			Assert.Equal(ImageXFormat.Png, ImageX.QueryFile(ix, F("byname.png")).Format);
		}
		using (ImageX bilevel = new ImageX(ix, 9, 5, 1, Color.White))
		{
			// A 1 bit image keeps 1 bit per pixel and its pixels through a TIFF round trip.
			bilevel.Save(F("bilevel.tif"));
			using (ImageX back = ImageX.FromFile(ix, F("bilevel.tif")))
			{
				Assert.Equal(1, back.BitsPerPixel);
				Assert.Equal(Pixels(bilevel), Pixels(back));
			}
		}
		// Saving into a folder that doesn't exist gives ErrorFileCreate.
		Assert.Equal(Result.ErrorFileCreate, Assert.Throws<ImageXException>(() => Picture(2, 2).Save(F("no/such/dir.png"))).Result);
	}

	[Fact]
	public void QueriesAndEditsPages()
	{
		using (ImageX a = Picture(20, 10))
		using (ImageX b = Picture(8, 6))
		{
			a.Resolution.Dimensions = new SizeF(300, 200);
			a.Save(F("a.tif"));
			b.Save(F("b.png"));
		}
		ImageXData q = ImageX.QueryFile(ix, F("a.tif"));
		// The resolution set before saving comes back from the query, together with 24 bits, no
		// compression and one page.
		Assert.Equal(new object[] { 20, 10, 24, ImageXFormat.Tiff, Compression.NoCompression, 1, new SizeF(300, 200) },
			new object[] { q.Width, q.Height, q.BitsPerPixel, q.Format, q.Compression, q.Pages, q.Resolution.Dimensions });
		q = ImageX.QueryBuffer(ix, File.ReadAllBytes(F("b.png")), 0);
		Assert.Equal(new object[] { 8, 6, ImageXFormat.Png }, new object[] { q.Width, q.Height, q.Format });
		using (FileStream fs = File.OpenRead(F("b.png")))
			Assert.Equal(8, ImageX.QueryFromStream(ix, fs, 0).Width);
		// A single-page file has only page 0.
		Assert.Equal(Result.IMG_ERR_BAD_PAGE_NUMBER, Assert.Throws<ImageXException>(() => ImageX.QueryFile(ix, F("a.tif"), 1)).Result);

		// Page widths trace: a.tif starts as [20]. Inserting b.png at 0 gives [8, 20]. Inserting
		// a.tif into itself at 2 adds its first page, giving [8, 20, 8]. Deleting page 0 then
		// leaves [20, 8].
		ImageX.InsertPage(ix, F("b.png"), F("a.tif"), 0);
		ImageX.InsertPage(ix, F("a.tif"), F("a.tif"), 2);
		Assert.Equal(3, ImageX.NumPages(ix, F("a.tif")));
		Assert.Equal(8, ImageX.QueryFile(ix, F("a.tif"), 0).Width);
		ImageX.DeletePage(ix, F("a.tif"), 0);
		Assert.Equal(new[] { 20, 8 }, new[] { ImageX.QueryFile(ix, F("a.tif"), 0).Width, ImageX.QueryFile(ix, F("a.tif"), 1).Width });
		Assert.Equal(Result.IMG_ERR_BAD_PAGE_NUMBER, Assert.Throws<ImageXException>(() => ImageX.DeletePage(ix, F("a.tif"), 2)).Result);
		// CompactFile writes a two-page copy to a new file; a PNG source gives ErrorNotSupported.
		ImageX.CompactFile(ix, F("a.tif"), F("c.tif"));
		Assert.Equal(2, ImageX.NumPages(ix, F("c.tif")));
		Assert.Equal(Result.ErrorNotSupported, Assert.Throws<ImageXException>(() => ImageX.CompactFile(ix, F("b.png"), F("d.tif"))).Result);
	}

	[Fact]
	public void TagsCommentsAndMetadataRoundTrip()
	{
		using (ImageX image = Picture(10, 6))
		{
			image.Save(F("m.tif"));
			image.Save(F("m.jpg"));
		}
		using (ImageX image = ImageX.FromFile(ix, F("m.tif")))
		{
			// TIFF tag 256 is ImageWidth, so it holds the width 10.
			Assert.Contains(image.Tags, t => t.TagNumber == 256 && t.GetUint32Tag()[0] == 10);
			// Tag 305 is stored as ASCII and comes back with its NUL terminator. Tag 41000 is an
			// extra Short tag with two values.
			image.Tags.Add(new ImageXTag(305, 0, "Clerk", TagTypes.Ascii));
			image.Tags.Add(new ImageXTag(41000, 0, new[] { 7, 8 }, TagTypes.Short));
			ImageXIptcCollection iptc = new ImageXIptcCollection();
			// IPTC record 2, dataset 120, holding "Exhibit", which is read back below as UTF-8
			// bytes.
			iptc.Add(new ImageXIptcData(2, 120, 7, 0, "Exhibit"));
			image.IptcDataSet = iptc;
			image.Save(F("m.tif"));
		}
		// ReadAllMetaData loads the tags and IPTC data of page 0. SaveAllMetaData writes the
		// edited tag set back to that page, and the reload below shows tag 305 gone with the width
		// unchanged.
		using (ImageX image = ImageX.ReadAllMetaData(ix, F("m.tif"), 0))
		{
			Assert.Equal("Clerk\0", Encoding.ASCII.GetString(Find(image, 305).GetTagBytes()));
			Assert.Equal(new ushort[] { 7, 8 }, Find(image, 41000).GetUInt16Tag());
			Assert.Equal("Exhibit", Encoding.UTF8.GetString((byte[])image.IptcDataSet[0].DataField));
			ImageXTagCollection tags = image.Tags;
			tags.Remove(Find(image, 305));
			ImageX.SaveAllMetaData(ix, image, F("m.tif"), 0);
		}
		using (ImageX image = ImageX.FromFile(ix, F("m.tif")))
		{
			Assert.DoesNotContain(image.Tags, t => t.TagNumber == 305);
			Assert.Equal(10, image.Width);
		}

		using (ImageX image = ImageX.FromFile(ix, F("m.jpg")))
		{
			Assert.Equal(0, image.JpegCommentCount);
			// Each comment is inserted at index 0, so adding "second" and then "first" stores them
			// in the order first, second.
			image.AddJpegComment(0, "second");
			image.AddJpegComment(0, "first");
			image.Save(F("m.jpg"));
		}
		using (ImageX image = ImageX.FromFile(ix, F("m.jpg")))
		{
			Assert.Equal(new[] { "first", "second" }, new[] { image.ReturnJpegComment(0), image.ReturnJpegComment(1) });
			// After deleting index 0, one comment is left at index 0, so deleting index 1 gives
			// ErrorNoComment.
			image.DeleteJpegComment(0);
			Assert.Equal(Result.ErrorNoComment, Assert.Throws<ImageXException>(() => image.DeleteJpegComment(1)).Result);
			Assert.Equal(1, image.JpegCommentCount);
		}
	}

	/// <summary>
	/// Returns null when no tag has that number.
	/// </summary>
	private static ImageXTag Find(ImageX image, int number)
	{
		foreach (ImageXTag t in image.Tags)
			if (t.TagNumber == number)
				return t;
		return null;
	}

	[Fact]
	public void BitmapGraphicsCopyUndoAndPalette()
	{
		using (ImageX image = new ImageX(ix, 12, 6, 24, Color.White))
		{
			Graphics g = image.GetGraphics();
			// Only one Graphics may be open at a time, and releasing when none is open also
			// throws.
			Assert.Throws<ImageXException>(() => image.GetGraphics());
			g.FillRectangle(Brushes.Black, 0, 0, 3, 3);
			image.ReleaseGraphics();
			Assert.Throws<ImageXException>(() => image.ReleaseGraphics());
			using (Bitmap b = image.ToBitmap(false))
				Assert.Equal(new[] { Color.Black.ToArgb(), Color.White.ToArgb() }, new[] { b.GetPixel(1, 1).ToArgb(), b.GetPixel(8, 4).ToArgb() });
			Assert.Equal(24, image.BitsPerPixel);

			using (ImageX copy = image.Copy())
			{
				Assert.Equal(Pixels(image), Pixels(copy));
				// The first Undo makes the image differ from the copy and the second restores it,
				// so two Undo calls switch between the last two states.
				image.Undo();
				Assert.NotEqual(Pixels(image), Pixels(copy));
				image.Undo();
				Assert.Equal(Pixels(image), Pixels(copy));
			}
			// A 24 bit image has no palette entries.
			Assert.Empty(image.Palette.Entries);
		}
		using (ImageX indexed = new ImageX(ix, 4, 4, 8, Color.Black))
		{
			ColorPalette pal = indexed.Palette;
			Assert.Equal(256, pal.Entries.Length);
			int index = Array.FindIndex(pal.Entries, c => c.ToArgb() == Color.Black.ToArgb());
			// The background's palette entry is found by its colour, edited, and the palette is
			// assigned back; pixels using that index then show the new colour.
			pal.Entries[index] = Color.FromArgb(10, 20, 30);
			indexed.Palette = pal;
			Assert.Equal(Color.FromArgb(10, 20, 30), indexed.Palette.Entries[index]);
			using (Bitmap b = indexed.ToBitmap(false))
				Assert.Equal(Color.FromArgb(10, 20, 30).ToArgb(), b.GetPixel(2, 2).ToArgb());
		}
	}

	[Fact]
	public void ProgressEventsAndErrorMapping()
	{
		List<int> percents = new List<int>();
		// Completion is recorded as a negative percent, so the final event stands out: a 20% step
		// while saving gives 20, 40, 60, 80, then -100.
		ImagXpress.ProgressEventHandler handler = (s, e) => percents.Add(e.IsComplete ? -e.PercentDone : e.PercentDone);
		List<long> status = new List<long>();
		ix.ImageStatusEvent += (s, e) => status.Add(e.BytesRead);
		ix.ProgressEvent += handler;
		ix.ProgressPercent = 20;
		using (ImageX image = Picture(30, 20))
			image.Save(F("p.bmp"));
		Assert.Equal(new[] { 20, 40, 60, 80, -100 }, percents);
		percents.Clear();
		using (ImageX image = ImageX.FromFile(ix, F("p.bmp")))
			Assert.Equal(-100, percents[percents.Count - 1]);
		Assert.True(percents.Count > 1);
		// The last status event reports as many bytes read as the file holds.
		Assert.Equal(new FileInfo(F("p.bmp")).Length, status[status.Count - 1]);
		ix.ProgressEvent -= handler;
		percents.Clear();
		// Once the handler is removed, loading records no progress.
		using (ImageX image = ImageX.FromFile(ix, F("p.bmp")))
			Assert.Empty(percents);

		ImagXpressException typed = Record(typeof(ImageX), Result.ErrorFileWrite, "x.tif");
		Assert.IsType<ImageXException>(typed);
		// The message is the result's text, a newline, then the given message. The inner
		// exception's HResult is the Result code.
		Assert.Equal("Error writing to file.\nx.tif", typed.Message);
		Assert.Equal((int)Result.ErrorFileWrite, typed.InnerException.HResult);
		// The type argument chooses the exception class: Processor gives ProcessorException, here
		// with an ArgumentException inside.
		Assert.IsType<ProcessorException>(Record(typeof(Processor), Result.ErrorBadAngle, ""));
		Assert.IsType<ArgumentException>(Record(typeof(Processor), Result.ErrorBadAngle, "").InnerException);
		Assert.IsType<ImageXViewException>(Record(typeof(ImageXView), Result.ErrorNoWindow, ""));
		// An unknown type and code give a generic message and no inner exception.
		typed = Record(typeof(string), (Result)(-999), "");
		Assert.Equal("General ImagXpress error: -999\n", typed.Message);
		Assert.Null(typed.InnerException);
		Assert.IsType<InternetException>(Record(typeof(ImageX), Result.ErrorFtp, "").InnerException);
		// Success throws nothing.
		ErrorHandler.HandleError(typeof(ImageX), Result.Success);
	}

	private static ImagXpressException Record(Type type, Result result, string message)
	{
		// ThrowsAny accepts subclasses, so callers can go on to check the exact type.
		return Assert.ThrowsAny<ImagXpressException>(() => ErrorHandler.HandleError(type, result, message));
	}

	[Fact]
	public void InternetOptionsCopyProxyAndCredentials()
	{
		InternetOptions options = new InternetOptions();
		options.ProxySettings = new WebProxy("http://proxy.example:8080");
		options.NetworkCredentials = new NetworkCredential("clerk", "secret");
		options.FtpMode = FtpMode.Passive;
		// The proxy is copied as host:port, without the scheme.
		Assert.Equal("proxy.example:8080", options.Data.proxyServer);
		Assert.Equal(new[] { "clerk", "secret" }, new[] { options.Data.userName, options.Data.password });
		options.NetworkCredentials.UserName = "judge";
		// Data keeps the values from assignment; a later change through NetworkCredentials doesn't
		// reach it.
		Assert.Equal("clerk", options.Data.userName);
		LoadOptions load = new LoadOptions();
		load.Internet.NetworkCredentials.UserName = "judge";
		// Update refreshes Data from the current credentials, so here the change does arrive.
		load.Update();
		Assert.Equal("judge", load.Internet.Data.userName);
		options.NetworkCredentials = null;
		// Clearing credentials or proxy gives empty strings and leaves the FTP mode as it was.
		Assert.Equal(new[] { "", "" }, new[] { options.Data.userName, options.Data.password });
		Assert.Equal(FtpMode.Passive, options.Data.ftpMode);
		options.ProxySettings = null;
		Assert.Equal("", options.Data.proxyServer);
	}
}
