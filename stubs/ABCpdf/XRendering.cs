// Stand-in for WebSupergoo.ABCpdf11.XRendering (ABCpdf 11, not served here): renders the Doc's
// current page with Ghostscript (Debian ghostscript) and writes the image with Magick.NET.
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using ImageMagick;

namespace WebSupergoo.ABCpdf11
{
    public class XRendering
    {
        public enum Compression { Zip, Jpeg }
        public enum ColorSpaceType { Gray, Rgb }

        private readonly Doc _doc;

        internal XRendering(Doc doc) { _doc = doc; }

        public double DotsPerInchX { get; set; } = 72;
        public double DotsPerInchY { get; set; } = 72;
        public int BitsPerChannel { get; set; } = 8;
        public ColorSpaceType ColorSpace { get; set; } = ColorSpaceType.Rgb;
        public Compression SaveCompression { get; set; } = Compression.Zip;
        public int SaveQuality { get; set; } = 75;
        /// <summary>"errordiffusion" dithers 1-bit output (Floyd-Steinberg); anything else thresholds.</summary>
        public string DefaultHalftone { get; set; } = string.Empty;
        /// <summary>Kept for the callers; Ghostscript always uses the halftones the page carries.</summary>
        public bool UseEmbeddedHalftone { get; set; } = true;
        public bool DrawAnnotations { get; set; } = true;
        /// <summary>Kept for the callers; each Save writes the current page alone.</summary>
        public bool SaveAppend { get; set; }

        /// <summary>
        /// Renders the Doc's Rect on its current page and writes it to the stream in the format the
        /// name's extension gives (for example "DUMMY.TIF").
        /// </summary>
        public void Save(string name, Stream stream)
        {
            string pdfFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".pdf");
            string pngFile = Path.ChangeExtension(pdfFile, ".png");
            try
            {
                File.WriteAllBytes(pdfFile, _doc.GetData());
                string device = ColorSpace == ColorSpaceType.Gray ? "pnggray" : "png16m";
                var gs = new ProcessStartInfo("gs", string.Format(CultureInfo.InvariantCulture,
                    "-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE={0} -r{1}x{2} -dFirstPage={3} -dLastPage={3} -dUseCropBox -dShowAnnots={4} -sOutputFile=\"{5}\" \"{6}\"",
                    device, DotsPerInchX, DotsPerInchY, _doc.PageNumber, DrawAnnotations ? "true" : "false", pngFile, pdfFile))
                { RedirectStandardError = true, RedirectStandardOutput = true };
                using (Process p = Process.Start(gs))
                {
                    string errors = p.StandardError.ReadToEnd() + p.StandardOutput.ReadToEnd();
                    p.WaitForExit();
                    if (p.ExitCode != 0 || !File.Exists(pngFile)) throw new InvalidOperationException("Ghostscript could not render the page: " + errors);
                }

                using var image = new MagickImage(pngFile);
                // Ghostscript draws the crop box (turned as the page says); keep the part that Rect covers.
                double[] crop = _doc.CropBox.Box, rect = _doc.Rect.Box;
                if (!rect.SequenceEqual(crop))
                {
                    image.Crop(new MagickGeometry(
                        (int)Math.Round((rect[0] - crop[0]) * DotsPerInchX / 72), (int)Math.Round((crop[3] - rect[3]) * DotsPerInchY / 72),
                        (uint)Math.Round((rect[2] - rect[0]) * DotsPerInchX / 72), (uint)Math.Round((rect[3] - rect[1]) * DotsPerInchY / 72)));
                    image.ResetPage();
                }
                if (ColorSpace == ColorSpaceType.Gray && BitsPerChannel == 1)
                {
                    image.Quantize(new QuantizeSettings
                    {
                        Colors = 2,
                        ColorSpace = ImageMagick.ColorSpace.Gray,
                        DitherMethod = DefaultHalftone == "errordiffusion" ? DitherMethod.FloydSteinberg : DitherMethod.No
                    });
                }
                image.Depth = (uint)BitsPerChannel;
                image.Density = new Density(DotsPerInchX, DotsPerInchY, DensityUnit.PixelsPerInch);
                image.Settings.Compression = SaveCompression == Compression.Jpeg ? CompressionMethod.JPEG : CompressionMethod.Zip;
                image.Quality = (uint)SaveQuality;
                image.Write(stream, Enum.Parse<MagickFormat>(Path.GetExtension(name).TrimStart('.'), true));
            }
            finally
            {
                File.Delete(pdfFile);
                File.Delete(pngFile);
            }
        }
    }
}
