/*
 * Tests an image processing library with xUnit. Most tests paint a small blue picture with a red
 * block, run Processor operations on it, and check pixel colours, sizes and bit depths. The other
 * tests drive the viewer's default context menu, its drawing and the about box. Run pairs each
 * operation on a fresh Processor with a check that reads the picture. Reflection helpers open
 * menus without a modal loop.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Drarivan.Common.Net;
using Drarivan.ImagXpressSdk;
using Xunit;

public class ProcessorViewTests : IDisposable
{
	/// <summary>
	/// Shared by every picture and processor in one test; xUnit builds a new class instance per
	/// test and calls Dispose after it.
	/// </summary>
	private readonly ImagXpress ix = new ImagXpress();

	public void Dispose() { ix.Dispose(); }

	/// <summary>A 24 bit 8 x 6 image: blue, with a red 4 x 3 block at its top left corner.</summary>
	private ImageX Picture()
	{
		ImageX image = new ImageX(ix, 8, 6, 24, Color.Blue);
		// The red block covers columns 0 to 3 and rows 0 to 2, which is 12 of the 48 pixels; the
		// other 36 stay blue.
		image.GetGraphics().FillRectangle(Brushes.Red, 0, 0, 4, 3);
		image.ReleaseGraphics();
		return image;
	}

	private static Color At(ImageX image, int x, int y)
	{
		// The Bitmap is disposed before returning; FromArgb(ToArgb()) yields a plain colour value
		// without a known-colour name.
		using (Bitmap b = image.ToBitmap(false))
			return Color.FromArgb(b.GetPixel(x, y).ToArgb());
	}

	/// <summary>
	/// Compares ARGB integers because Color equality also compares names, so Color.Red would not
	/// equal FromArgb(255, 0, 0).
	/// </summary>
	private static void Is(Color expected, Color actual) { Assert.Equal(expected.ToArgb(), actual.ToArgb()); }

	/// <summary>Runs the operation on a fresh picture through a Processor and hands the picture on.</summary>
	private void Run(Action<Processor> op, Action<ImageX> check)
	{
		using (ImageX image = Picture())
		using (Processor p = new Processor(ix, image))
		{
			op(p);
			// The check runs while the Processor is still open, so it sees the picture exactly as
			// the operation left it.
			check(image);
		}
	}

	[Fact]
	public void ColourOperationsChangeThePixelsInsideTheArea()
	{
		// Negating red (255, 0, 0) gives (0, 255, 255).
		Run(p => p.Negate(), i => Is(Color.FromArgb(0, 255, 255), At(i, 0, 0)));
		Run(p => p.Brightness(-100), i => Is(Color.Black, At(i, 7, 5)));
		Run(p => p.Contrast(-100), i => Is(Color.FromArgb(128, 128, 128), At(i, 0, 0)));
		Run(p => p.Gamma(2), i => Is(Color.FromArgb(255, 0, 0), At(i, 0, 0)));
		Run(p => p.AdjustRGB(AdjustType.Relative, -50, 0, 0), i => Is(Color.FromArgb(128, 0, 0), At(i, 0, 0)));
		// 76 matches the usual luma weight for red: 0.299 × 255 ≈ 76.
		Run(p => p.ApplyGrayscaleTransform(0, 0), i => Is(Color.FromArgb(76, 76, 76), At(i, 0, 0)));
		Run(p => p.ReplaceColors(Color.FromArgb(200, 0, 0), Color.Red, Color.Lime), i => Is(Color.Lime, At(i, 3, 2)));
		Run(p =>
		{
			// 12 red pixels and 2 distinct colours. The red histogram counts 36 blue pixels at 0
			// and 12 red pixels at 255.
			Assert.Equal(12, p.ColorCount(Color.Red));
			Assert.Equal(2, p.UniqueColors());
			int[] r, g, b;
			p.RGBColorCount(out r, out g, out b);
			Assert.Equal(new[] { 36, 12 }, new[] { r[0], r[255] });
			// The area spans x 2 to 5 and y 2 to 3, so only (2,2) and (3,2) of the red block fall
			// inside it.
			p.SetArea(new RectangleF(2, 2, 4, 2));
			Assert.Equal(2, p.ColorCount(Color.Red));
			List<int> done = new List<int>();
			p.ProgressEvent += (s, e) => done.Add(e.PercentDone);
			p.Negate();
			// The last progress report must be 100.
			Assert.Equal(100, done[done.Count - 1]);
		}, i =>
		{
			Is(Color.FromArgb(0, 255, 255), At(i, 2, 2));
			// (1,1) lies outside the area, so it stays red; Undo then restores (2,2).
			Is(Color.Red, At(i, 1, 1));
			Is(Color.Blue, At(i, 7, 5));
			i.Undo();
			Is(Color.Red, At(i, 2, 2));
		});
	}

	[Fact]
	public void GeometryDepthMergeAndTile()
	{
		// Flipping moves the red block to rows 3 to 5, and mirroring moves it to columns 4 to 7.
		Run(p => p.Flip(), i => Is(Color.Red, At(i, 0, 5)));
		Run(p => p.Mirror(), i => Is(Color.Red, At(i, 7, 0)));
		// Only the top three rows are mirrored, so the bottom-left corner keeps its blue.
		Run(p => { p.SetArea(new RectangleF(0, 0, 8, 3)); p.Mirror(); }, i => { Is(Color.Red, At(i, 7, 0)); Is(Color.Blue, At(i, 0, 0)); Is(Color.Blue, At(i, 0, 5)); });
		Run(p => p.Rotate(90), i => Assert.Equal(new Size(6, 8), new Size(i.Width, i.Height)));
		// The bounding box is 8·cos45 + 6·sin45 ≈ 9.9, giving 10 on both sides.
		Run(p => p.Rotate(45), i => Assert.Equal(new Size(10, 10), new Size(i.Width, i.Height)));
		// Crop pixel (3,2) is source pixel (5,3), which lies outside the red block.
		Run(p => p.Crop(new Rectangle(2, 1, 4, 3)), i => { Assert.Equal(new Size(4, 3), new Size(i.Width, i.Height)); Is(Color.Blue, At(i, 3, 2)); });
		Run(p => p.Resize(new Size(16, 3), default(ResizeType)), i => Assert.Equal(new Size(16, 3), new Size(i.Width, i.Height)));
		// The corner turns black at 1 bit per pixel; at 8 bits it stays red.
		Run(p => p.ColorDepth(1, default(PaletteType), default(DitherType)), i => { Assert.Equal(1, i.ImageXData.BitsPerPixel); Is(Color.Black, At(i, 0, 0)); });
		Run(p => p.ColorDepth(8, default(PaletteType), default(DitherType)), i => { Assert.Equal(8, i.ImageXData.BitsPerPixel); Is(Color.Red, At(i, 0, 0)); });
		Run(p => p.Binarize(default(BinarizeMode), 10, 20, 0, 1, 0, 0, default(BinarizeBlur)), i => { Assert.Equal(1, i.ImageXData.BitsPerPixel); Is(Color.White, At(i, 0, 0)); });
		Run(p => p.Tile(new Size(4, 3)), i => { Is(Color.Red, At(i, 0, 0)); Is(Color.Red, At(i, 4, 3)); Is(Color.Blue, At(i, 7, 5)); });
		using (ImageX white = new ImageX(ix, 2, 2, 24, Color.White))
		{
			ImageX source = white;
			Run(p => p.Merge(ref source, default(MergeSize), default(MergeStyle), false, Color.Black, 100, 0), i => Is(Color.White, At(i, 1, 1)));
			// With transparency on and White as the transparent colour, the white source is
			// skipped and the red shows through.
			Run(p => p.Merge(ref source, default(MergeSize), default(MergeStyle), true, Color.White, 100, 0), i => Is(Color.Red, At(i, 1, 1)));
		}
	}

	[Fact]
	public void AlphaAndPlanes()
	{
		Run(p =>
		{
			byte a;
			p.AlphaFill(200);
			p.AlphaSet(1, 1, 10);
			p.AlphaInvert();
			p.AlphaGet(1, 1, out a);
			// Alpha is filled with 200, (1,1) is set to 10, and inverting gives 255 − 10 = 245
			// there and 255 − 200 = 55 elsewhere.
			Assert.Equal(245, a);
			Bitmap plane;
			p.AlphaBitmapReturn(out plane);
			Assert.Equal(55, plane.GetPixel(0, 0).R);
			p.AlphaFlatten(Color.White);
		}, i => { Assert.Equal(24, i.ImageXData.BitsPerPixel); Is(Color.FromArgb(255, 200, 200), At(i, 0, 0)); });
		Run(p =>
		{
			Bitmap r, g, b, a;
			p.ColorSeparation(SeparationType.Rgba, out r, out g, out b, out a);
			Assert.Equal(255, r.GetPixel(0, 0).R);
			Assert.Equal(0, r.GetPixel(7, 5).R);
			p.Negate();
			// The planes were saved before Negate, so joining them brings the red back.
			p.ColorJoin(JoinType.Argb, r, g, b, a);
		}, i => Is(Color.Red, At(i, 0, 0)));
	}

	[Fact]
	public void EngineFiltersReturnAndLeaveThePixels()
	{
		// Each filter call must return; the corner pixel is checked afterwards.
		Run(p => { p.Blur(); p.Despeckle(); p.Emboss(); p.DocumentBorderCrop(); p.AutoLevel(); }, i => Is(Color.Red, At(i, 0, 0)));
	}

	[Fact]
	public void ArgumentChecksGiveTypedErrors()
	{
		using (ImageX image = Picture())
		using (Processor p = new Processor(ix, image))
		{
			// Asserts both that a ProcessorException is thrown and which Result it carries.
			Action<Result, Action> fails = (result, op) => Assert.Equal(result, Assert.Throws<ProcessorException>(op).Result);
			fails(Result.ErrorInvalidOption, () => p.Posterize(1));
			fails(Result.ErrorInvalidOption, () => p.Sharpen(11));
			fails(Result.ErrorInvalidOption, () => p.Brightness(101));
			fails(Result.ErrorInvalidOption, () => p.ColorDepth(16, default(PaletteType), default(DitherType)));
			fails(Result.ErrorBadAngle, () => p.Rotate(361));
			fails(Result.ErrorInvalidOption, () => p.Crop(new Rectangle(-1, 0, 2, 2)));
			fails(Result.ErrorCropping, () => p.Crop(new Rectangle(4, 4, 5, 5)));
			fails(Result.ErrorInvalidOption, () => p.Resize(new Size(0, 4), default(ResizeType)));
			// The rejected calls leave the picture at its original 8 x 6.
			Assert.Equal(new Size(8, 6), new Size(image.Width, image.Height));
		}
		// A Processor built without an image throws on its first operation.
		Assert.Throws<ProcessorException>(() => new Processor().Negate());
	}

	/// <summary>
	/// Opens the menu over the view as a right click does, without ContextMenu.Show's modal loop: the
	/// menu learns its source control (Mono's field, else .NET's) and raises Popup.
	/// </summary>
	private static void Open(ContextMenu menu, Control source)
	{
		// The runtimes store the source control in private fields with different names, so the
		// first name that exists is used.
		BindingFlags flags = BindingFlags.Instance | BindingFlags.NonPublic;
		(typeof(ContextMenu).GetField("src_control", flags) ?? typeof(ContextMenu).GetField("sourceControl", flags)).SetValue(menu, source);
		Popup(menu);
	}

	private static void Popup(Menu menu)
	{
		// OnPopup is protected, so it is invoked through reflection; this refreshes the check and
		// enabled states before they are read.
		menu.GetType().GetMethod("OnPopup", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(menu, new object[] { EventArgs.Empty });
	}

	[Fact]
	public void ViewerMenuSetsZoomFitAndTogglesAndShowsImageInfo()
	{
		using (ImageX image = Picture())
		using (Form form = new Form())
		{
			ImageXView view = new ImageXView { Dock = DockStyle.Fill, Image = image };
			form.Controls.Add(view);
			form.Show();
			ContextMenu menu = view.ContextMenu;
			Assert.IsType<ImagXpressDefaultContextMenu>(menu);
			Open(menu, view);
			MenuItem zoom = menu.MenuItems[0], bestFit = zoom.MenuItems[8];

			// Item 3 of the zoom submenu sets a zoom factor of 2.0.
			zoom.MenuItems[3].PerformClick();
			Assert.Equal(2.0, view.ZoomFactor);
			bestFit.PerformClick();
			Assert.Equal(AutoResizeType.BestFit, view.AutoResize);
			// The checks are only read after a Popup refresh.
			Popup(zoom);
			Assert.True(bestFit.Checked);
			Assert.False(zoom.MenuItems[3].Checked);
			zoom.MenuItems[0].PerformClick();
			// Item 0 sets crop mode at 0.25 and clears the best-fit check.
			Assert.Equal(new object[] { AutoResizeType.CropImage, 0.25 }, new object[] { view.AutoResize, view.ZoomFactor });
			Popup(zoom);
			Assert.True(zoom.MenuItems[0].Checked);
			Assert.False(bestFit.Checked);

			foreach (int item in new[] { 1, 2, 3 })
			{
				Popup(menu);
				menu.MenuItems[item].PerformClick();
				Popup(menu);
				Assert.True(menu.MenuItems[item].Checked);
			}
			// Each of items 1 to 3 is clicked once and reads as checked afterwards, leaving all
			// three flags on.
			Assert.True(view.Dithered && view.Antialias && view.Smoothing);

			menu.MenuItems[5].PerformClick();
			Form info = Assert.Single(Application.OpenForms.Cast<Form>(), f => f.Text == "Image Info");
			Assert.Contains("8 x 6 pixels", info.Controls[0].Text);
			info.Close();
			view.Image = null;
			Popup(menu);
			// The image info item is disabled while the view has no image and re-enabled when one
			// is set.
			Assert.False(menu.MenuItems[5].Enabled);
			view.Image = image;
			Popup(menu);
			Assert.True(menu.MenuItems[5].Enabled);
		}
	}

	[Fact]
	public void ViewerDrawsTheImageByFitMode()
	{
		using (ImageX image = Picture())
		using (ImageXView view = new ImageXView { Size = new Size(80, 80), Image = image, AutoResize = AutoResizeType.FitWidth })
		using (Bitmap shot = new Bitmap(80, 80))
		{
			view.DrawToBitmap(shot, new Rectangle(0, 0, 80, 80));
			// FitWidth scales 8 to 80, a factor of 10, so the picture is 80 x 60. The red block
			// then covers 0 to 39 by 0 to 29, and row 65 lies below the picture.
			Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(35, 25).ToArgb());
			Assert.Equal(Color.Blue.ToArgb(), shot.GetPixel(75, 55).ToArgb());
			Assert.NotEqual(Color.Blue.ToArgb(), shot.GetPixel(75, 65).ToArgb());
		}
	}

	[Fact]
	public void AboutBoxOpens()
	{
		string title = null;
		using (Timer timer = new Timer { Interval = 200 })
		{
			timer.Tick += delegate
			{
				// Each tick looks for the AboutBox form, records its title and closes it, which
				// lets ix.AboutBox() return.
				Form about = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f is AboutBox);
				if (about == null) return;
				title = about.Text;
				about.Close();
			};
			timer.Start();
			ix.AboutBox();
		}
		Assert.Equal("About Drarivan.ImagXpressSdk", title);
	}
}
