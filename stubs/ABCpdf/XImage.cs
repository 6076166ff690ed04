// Stand-in for WebSupergoo.ABCpdf11.XImage (ABCpdf 11, not served here): an image to place on a
// page. Raster data (TIFF, PNG, JPEG, ...) is read with Magick.NET; PDF data is placed as a page
// with PDFsharp.
using System.IO;
using System.Text;
using ImageMagick;
using PdfSharp.Drawing;

namespace WebSupergoo.ABCpdf11
{
    public class XImage
    {
        private byte[] _data;

        public void SetData(byte[] data)
        {
            _data = data;
        }

        /// <summary>The frame (TIFF page, PDF page) to place, counting from 0.</summary>
        public int Frame { get; set; }

        /// <summary>The frame's size in points at its own resolution, as "0 0 width height".</summary>
        public XRect Bounds
        {
            get
            {
                using (Load(out double width, out double height))
                {
                    return new XRect { String = XRect.Format(new[] { 0, 0, width, height }) };
                }
            }
        }

        internal bool IsPdf => _data.Length > 4 && Encoding.ASCII.GetString(_data, 0, 5) == "%PDF-";

        /// <summary>Reads the frame; width and height are its size in points at its own resolution.</summary>
        internal PdfSharp.Drawing.XImage Load(out double width, out double height)
        {
            if (IsPdf)
            {
                XPdfForm form = XPdfForm.FromStream(new MemoryStream(_data));
                form.PageIndex = Frame;
                width = form.PointWidth;
                height = form.PointHeight;
                return form;
            }
            using var image = new MagickImage(_data, new MagickReadSettings { FrameIndex = (uint)Frame, FrameCount = 1 });
            double dpiX = image.Density.X > 0 ? image.Density.ChangeUnits(DensityUnit.PixelsPerInch).X : 72;
            double dpiY = image.Density.Y > 0 ? image.Density.ChangeUnits(DensityUnit.PixelsPerInch).Y : 72;
            width = image.Width * 72 / dpiX;
            height = image.Height * 72 / dpiY;
            image.Format = MagickFormat.Bmp;
            return PdfSharp.Drawing.XImage.FromStream(new MemoryStream(image.ToByteArray()));
        }
    }
}
