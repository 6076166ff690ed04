using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Drarivan.ImagXpressSdk;

/// <summary>
/// Loads the image named on the command line into an ImageXView, turns it into its negative with a
/// Processor, saves the result next to it as NAME-negative.png and shows it; right click the image
/// for the viewer's menu (zoom, fit, Dither, Antialias, Smooth, Image Info).
/// </summary>
static class Program
{
	[STAThread]
	static int Main(string[] args)
	{
		if (args.Length != 1)
		{
			Console.Error.WriteLine("usage: ImageViewer.exe <image file>");
			return 2;
		}
		using (ImagXpress imagXpress = new ImagXpress())
		using (ImageX image = ImageX.FromFile(imagXpress, args[0]))
		using (Processor processor = new Processor(imagXpress, image))
		{
			processor.Negate();
			string saved = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(args[0])), Path.GetFileNameWithoutExtension(args[0]) + "-negative.png");
			image.Save(saved);
			Console.WriteLine("{0}: {1} x {2}, {3} bits per pixel; negative saved to {4}", args[0], image.Width, image.Height, image.ImageXData.BitsPerPixel, saved);

			Form form = new Form { Text = "ImageViewer - " + Path.GetFileName(saved), ClientSize = new Size(640, 480) };
			form.Controls.Add(new ImageXView { Dock = DockStyle.Fill, Image = image, AutoResize = AutoResizeType.BestFit, Smoothing = true });
			Application.Run(form);
		}
		return 0;
	}
}
