/*
 * Stamps endorsement text onto one PDF page and strips such a band back off raster images or PDFs,
 * driven by a settings list of string values. Stamp and RemoveStamp both get the band's side from
 * Side and its depth from Band, which measures the text from TextSize and turns it by Angle. Kept
 * then gives the part of the page outside the band: Stamp draws the old page there and puts the
 * text in the band, and RemoveStamp keeps only that part. Setting gives the fallback for any
 * missing or blank key, and numeric settings go through int.Parse or bool.Parse.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ImageMagick;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace FENRIZA.Shared.ImageManipulation
{
    /// <summary>
    /// Draws an endorsement (the settings of cDocumentEndorsement.EndorsementSettings) on a page
    /// and takes its white band off again. XLoc and YLoc are points (1/72 inch) from the top left
    /// of the band when AddWhiteSpace is set, otherwise of the page. The band lies on
    /// PageSideToApplyAnnotation (Top, Bottom, Left or Right; Top when empty) and is as deep as
    /// the text's offset plus its extent. AnnotationTextDirection turns the text clockwise:
    /// 0, 90, 180 or 270 degrees, TopToBottom or Vertical (90), BottomToTop (270).
    /// </summary>
    public class AnnotateStamp
    {
        static AnnotateStamp()
        {
            // A resolver that is already installed is kept; one is set here only when none exists,
            // before this class makes any XFont.
            if (GlobalFontSettings.FontResolver == null)
            {
                GlobalFontSettings.FontResolver = new SystemFontResolver();
            }
        }

        /// <summary>
        /// Stamps page PDFPage (1-based) of the PDF. With AddWhiteSpace the page grows by the band,
        /// or keeps its size with PreserveOriginalImageDimensions, its content then squeezed beside
        /// the band.
        /// </summary>
        public byte[] Stamp(byte[] page, SortedList<string, string> settings)
        {
            // A PDFPage outside 1..PageCount matches no page, so every page is copied unchanged.
            int pageNumber = int.Parse(Setting(settings, "PDFPage", "1"));
            bool addWhiteSpace = bool.Parse(Setting(settings, "AddWhiteSpace", "False"));
            bool preserve = bool.Parse(Setting(settings, "PreserveOriginalImageDimensions", "False"));
            string side = Side(settings);
            // Without AddWhiteSpace the band is 0, so Kept covers the whole page and the text lies
            // over the content.
            double band = addWhiteSpace ? Band(settings) : 0;

            // Import mode lets the untouched pages be added to the new document.
            using var input = PdfReader.Open(new MemoryStream(page), PdfDocumentOpenMode.Import);
            // The same bytes are opened a second time as a form so the chosen page can be drawn,
            // scaled, onto a new page.
            using var form = XPdfForm.FromStream(new MemoryStream(page));
            using var output = new PdfDocument();
            for (int i = 0; i < input.PageCount; i++)
            {
                if (i != pageNumber - 1)
                {
                    output.AddPage(input.Pages[i]);
                    continue;
                }
                // XPdfForm page numbers are 1-based, while i is 0-based.
                form.PageNumber = i + 1;
                double width = form.PointWidth, height = form.PointHeight;
                if (!preserve)
                {
                    // For example, a 612 x 792 page with a 30 point TOP band becomes 612 x 822; a
                    // LEFT band of 30 makes it 642 x 792.
                    width += IsSide(side) ? band : 0;
                    height += IsSide(side) ? 0 : band;
                }
                PdfPage stamped = output.AddPage();
                stamped.Width = XUnit.FromPoint(width);
                stamped.Height = XUnit.FromPoint(height);
                using var gfx = XGraphics.FromPdfPage(stamped);
                // Without preserve, Kept is the original size moved past the band. With preserve,
                // the page keeps its size and the content is squeezed into the smaller rectangle,
                // e.g. 612 x 762 from y 30.
                gfx.DrawImage(form, Kept(width, height, band, side));
                // The band's top left is the page origin for TOP and LEFT, width - band for RIGHT
                // and height - band for BOTTOM; DrawText then adds XLoc and YLoc.
                var origin = new XPoint(!addWhiteSpace || side != "RIGHT" ? 0 : width - band, !addWhiteSpace || side != "BOTTOM" ? 0 : height - band);
                DrawText(gfx, settings, origin);
            }
            return Save(output);
        }

        /// <summary>
        /// Takes the band the settings describe off every page of an image, or of a PDF when IsPDF is
        /// True, and gives back the same format. With PreserveOriginalImageDimensions the rest is
        /// stretched back to the page size. A page no deeper than the band is returned unchanged,
        /// and log (when given) is told.
        /// </summary>
        public byte[] RemoveStamp(byte[] bytes, SortedList<string, string> settings, Action<string> log)
        {
            bool preserve = bool.Parse(Setting(settings, "PreserveOriginalImageDimensions", "False"));
            string side = Side(settings);
            double band = Band(settings);

            if (!bool.Parse(Setting(settings, "IsPDF", "False")))
            {
                using var image = new MagickImage(bytes);
                MagickFormat format = image.Format;
                // The band is in points, so the density along the cut axis turns it into pixels:
                // 36 points at 200 dpi is 100 pixels. A zero density counts as 72, one point per
                // pixel.
                double dpi = IsSide(side) ? image.Density.ChangeUnits(DensityUnit.PixelsPerInch).X : image.Density.ChangeUnits(DensityUnit.PixelsPerInch).Y;
                double pixels = band * (dpi > 0 ? dpi : 72) / 72;
                if (pixels >= (IsSide(side) ? image.Width : image.Height))
                {
                    log?.Invoke("The page is no deeper than the endorsement band; nothing removed.");
                    return bytes;
                }
                uint width = image.Width, height = image.Height;
                XRect kept = Kept(width, height, Math.Round(pixels), side);
                image.Crop(new MagickGeometry((int)kept.X, (int)kept.Y, (uint)kept.Width, (uint)kept.Height));
                // ResetPage drops the page offset that Crop leaves on the image, so the result
                // starts at 0,0.
                image.ResetPage();
                if (preserve)
                {
                    // IgnoreAspectRatio stretches the kept part back to the exact original pixel
                    // size.
                    image.Resize(new MagickGeometry(width, height) { IgnoreAspectRatio = true });
                }
                // The image is written back in the format it was read in.
                return image.ToByteArray(format);
            }

            using var input = XPdfForm.FromStream(new MemoryStream(bytes));
            using var output = new PdfDocument();
            for (int i = 1; i <= input.PageCount; i++)
            {
                input.PageNumber = i;
                double width = input.PointWidth, height = input.PointHeight;
                if (band >= (IsSide(side) ? width : height))
                {
                    log?.Invoke("The page is no deeper than the endorsement band; nothing removed.");
                    // One page that is too shallow returns the original bytes whole, even if
                    // earlier pages were already cut.
                    return bytes;
                }
                XRect kept = Kept(width, height, band, side);
                double newWidth = preserve ? width : kept.Width, newHeight = preserve ? height : kept.Height;
                // Without preserve both scales are 1. With a 30 point TOP band on 612 x 792,
                // preserve gives scaleY 792 / 762, about 1.039.
                double scaleX = newWidth / kept.Width, scaleY = newHeight / kept.Height;
                PdfPage page = output.AddPage();
                page.Width = XUnit.FromPoint(newWidth);
                page.Height = XUnit.FromPoint(newHeight);
                using var gfx = XGraphics.FromPdfPage(page);
                // The whole page is drawn shifted by the kept rectangle's corner, so the band
                // falls outside the new page and is cut off.
                gfx.DrawImage(input, -kept.X * scaleX, -kept.Y * scaleY, width * scaleX, height * scaleY);
            }
            return Save(output);
        }

        /// <summary>
        /// The part of a width x height page outside a band of the given depth on the side.
        /// </summary>
        private static XRect Kept(double width, double height, double band, string side)
        {
            // Any side other than BOTTOM, LEFT or RIGHT is treated as TOP, the band then being
            // removed from y 0.
            return side switch
            {
                "BOTTOM" => new XRect(0, 0, width, height - band),
                "LEFT" => new XRect(band, 0, width - band, height),
                "RIGHT" => new XRect(0, 0, width - band, height),
                _ => new XRect(0, band, width, height - band)
            };
        }

        private static double Band(SortedList<string, string> settings)
        {
            // Only the text is measured here, so a large fixed measuring area is enough.
            XSize text = TextSize(XGraphics.CreateMeasureContext(new XSize(1000, 1000), XGraphicsUnit.Point, XPageDirection.Downwards), settings, out _);
            int angle = Angle(settings);
            // At 90 or 270 degrees the text's width and height swap. For example, text 100 x 20
            // turned 90 degrees on a LEFT band with XLoc 10 gives a band 30 deep.
            double across = angle == 90 || angle == 270 ? text.Width : text.Height;
            double along = angle == 90 || angle == 270 ? text.Height : text.Width;
            return IsSide(Side(settings)) ? int.Parse(Setting(settings, "XLoc", "0")) + along : int.Parse(Setting(settings, "YLoc", "0")) + across;
        }

        private static void DrawText(XGraphics gfx, SortedList<string, string> settings, XPoint origin)
        {
            XSize size = TextSize(gfx, settings, out XFont font);
            string colorName = Setting(settings, "TextColor", "");
            var color = new MagickColor(colorName.Length > 0 ? colorName : "black");
            var brush = new XSolidBrush(XColor.FromArgb(color.A, color.R, color.G, color.B));
            var state = gfx.Save();
            // The origin is moved first, so the later rotation turns the text about its own
            // corner.
            gfx.TranslateTransform(origin.X + int.Parse(Setting(settings, "XLoc", "0")), origin.Y + int.Parse(Setting(settings, "YLoc", "0")));
            switch (Angle(settings))
            {
                case 90:
                    // A clockwise turn of 90 degrees moves the text box to the left of the origin,
                    // so shifting by its height brings it back. 180 needs both extents and 270 the
                    // width. Other angles get no shift.
                    gfx.TranslateTransform(size.Height, 0);
                    break;
                case 180:
                    gfx.TranslateTransform(size.Width, size.Height);
                    break;
                case 270:
                    gfx.TranslateTransform(0, size.Width);
                    break;
            }
            gfx.RotateTransform(Angle(settings));
            double lineHeight = font.GetHeight();
            string[] lines = Lines(settings);
            for (int i = 0; i < lines.Length; i++)
            {
                gfx.DrawString(lines[i], font, brush, new XRect(0, i * lineHeight, size.Width, lineHeight), XStringFormats.TopLeft);
            }
            // Restoring the state keeps the translation and rotation from affecting later drawing
            // on gfx.
            gfx.Restore(state);
        }

        /// <summary>
        /// The unturned size of the text, one line per line break.
        /// </summary>
        private static XSize TextSize(XGraphics gfx, SortedList<string, string> settings, out XFont font)
        {
            int fontSize = int.Parse(Setting(settings, "FontSize", "0"));
            string fontName = Setting(settings, "FontName", "");
            // A size of zero or less becomes 12, and an empty name becomes Arial.
            font = new XFont(fontName.Length > 0 ? fontName : "Arial", fontSize > 0 ? fontSize : 12);
            // An out parameter cannot be used inside the lambda below, so it is copied to a local
            // first.
            XFont measureFont = font;
            string[] lines = Lines(settings);
            // The width is the widest line, and the height is one font line height per line. Empty
            // text still counts as one empty line.
            return new XSize(lines.Max(line => gfx.MeasureString(line, measureFont).Width), lines.Length * font.GetHeight());
        }

        private static string[] Lines(SortedList<string, string> settings)
        {
            // CRLF is folded to LF before the split, so Windows line breaks give no stray carriage
            // returns. A lone CR stays in its line.
            return Setting(settings, "Text", "").Replace("\r\n", "\n").Split('\n');
        }

        private static int Angle(SortedList<string, string> settings)
        {
            string direction = Setting(settings, "AnnotationTextDirection", "");
            if (int.TryParse(direction, out int degrees))
            {
                // Any whole number is brought into 0..359: -90 gives 270 and 450 gives 90.
                return (degrees % 360 + 360) % 360;
            }
            return direction.ToUpperInvariant() switch
            {
                "TOPTOBOTTOM" or "VERTICAL" => 90,
                "BOTTOMTOTOP" => 270,
                _ => 0
            };
        }

        private static string Side(SortedList<string, string> settings)
        {
            string side = Setting(settings, "PageSideToApplyAnnotation", "").ToUpperInvariant();
            return side == "BOTTOM" || side == "LEFT" || side == "RIGHT" ? side : "TOP";
        }

        private static bool IsSide(string side)
        {
            return side == "LEFT" || side == "RIGHT";
        }

        private static string Setting(SortedList<string, string> settings, string key, string fallback)
        {
            // A key that is present but blank falls back just like a missing one.
            return settings.TryGetValue(key, out string value) && !string.IsNullOrWhiteSpace(value) ? value : fallback;
        }

        private static byte[] Save(PdfDocument document)
        {
            using var stream = new MemoryStream();
            // The false argument leaves the stream open, and ToArray then copies out the written
            // bytes.
            document.Save(stream, false);
            return stream.ToArray();
        }
    }
}
