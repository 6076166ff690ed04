/*
 * Checks PdfContrast.CreateContrastPdfFile on generated two-page PDFs. The output is written next
 * to the input with a _HighContrast suffix, and each page gets a leading content stream that
 * selects a graphics state carrying a transfer function. The rendered pages also come out darker.
 * MakePdf builds the input with PdfSharp, and MeanGrey renders one page through Ghostscript and
 * measures it with Magick.NET. The second test checks that bad input gives an empty string instead
 * of a file.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using ImageMagick;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;
using PdfSharp.Pdf.IO;
using Xunit;

namespace DaldeRex.Tests
{
    public class PdfContrastTests
    {
        /// <summary>
        /// xUnit creates one instance per test, so every test gets its own fresh temp folder and
        /// tests never see each other's files.
        /// </summary>
        private readonly string _folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DaldeRexTests_" + Guid.NewGuid().ToString("N"))).FullName;

        // Page 1 has one content stream (a reference); page 2 has two (an array).
        private string MakePdf()
        {
            string path = Path.Combine(_folder, "case.pdf");
            using (var doc = new PdfDocument())
            {
                for (int i = 1; i <= 2; i++)
                {
                    PdfPage page = doc.AddPage();
                    // The rectangles shift 50 points per layer, so each layer draws in a visibly
                    // different place.
                    for (int layer = 1; layer <= i; layer++)
                    {
                        using XGraphics g = XGraphics.FromPdfPage(page);
                        // Mid grey is 160 of 255, about 0.63 of white; a power-2 transfer maps it
                        // to about 0.39, roughly 100 of 255.
                        g.DrawRectangle(new XSolidBrush(XColor.FromArgb(160, 160, 160)), 50 * layer, 50, 200, 200);
                    }
                }
                doc.Save(path);
            }
            return path;
        }

        private static double MeanGrey(string pdf, int page)
        {
            string png = Path.ChangeExtension(pdf, page + ".png");
            // Needs gs on the PATH. Writes a 20 dpi greyscale PNG of the one page beside the PDF,
            // for example case.1.png for page 1.
            Process.Start("gs", $"-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE=pnggray -r20 -dFirstPage={page} -dLastPage={page} -sOutputFile=\"{png}\" \"{pdf}\"").WaitForExit();
            using var image = new MagickImage(png);
            return image.Statistics().GetChannel(PixelChannel.Gray).Mean;
        }

        [Fact]
        public void CreateContrastPdfFile_PutsTheTransferFunctionFirstOnEveryPage()
        {
            string input = MakePdf();
            // A stale file already sits at the output path; opening the result as a PDF below only
            // works if it was overwritten.
            File.WriteAllText(Path.Combine(_folder, "case_HighContrast.pdf"), "an earlier copy");

            string output = PdfContrast.CreateContrastPdfFile(input);

            Assert.Equal(Path.Combine(_folder, "case_HighContrast.pdf"), output);
            using (PdfDocument doc = PdfReader.Open(output, PdfDocumentOpenMode.Import))
            {
                // Both pages end with one more content stream than the input had: 1+1 and 2+1.
                Assert.Equal(new[] { 2, 3 }, doc.Pages.Cast<PdfPage>().Select(p => p.Elements.GetArray("/Contents").Elements.Count));
                foreach (PdfPage page in doc.Pages)
                {
                    var first = (PdfDictionary)((PdfReference)page.Elements.GetArray("/Contents").Elements[0]).Value;
                    // The prepended stream only selects /GS1, so every original drawing command on
                    // the page runs under that state.
                    Assert.Equal("/GS1 gs\n", System.Text.Encoding.ASCII.GetString(first.Stream.UnfilteredValue));
                    var gs = (PdfDictionary)page.Resources.Elements.GetDictionary("/ExtGState").Elements.GetReference("/GS1").Value;
                    var function = (PdfDictionary)gs.Elements.GetReference("/TR").Value;
                    // The /TR function is a PostScript calculator body that raises each colour
                    // value to the power 2.
                    Assert.Equal("{2 exp}", System.Text.Encoding.ASCII.GetString(function.Stream.Value));
                }
            }
            for (int page = 1; page <= 2; page++)
            {
                // Both renders use the same resolution, so a drop of more than one grey level per
                // page shows the transfer function took effect.
                Assert.True(MeanGrey(output, page) < MeanGrey(input, page) - 1);
            }
        }

        [Fact]
        public void CreateContrastPdfFile_NotAPdfNameOrUnreadablePdf_GivesEmpty()
        {
            string text = Path.Combine(_folder, "case.txt");
            string broken = Path.Combine(_folder, "broken.pdf");
            File.WriteAllText(text, "text");
            File.WriteAllText(broken, "not a pdf at all");

            // A name without .pdf and a file that fails to parse both give an empty string rather
            // than throwing.
            Assert.Equal(string.Empty, PdfContrast.CreateContrastPdfFile(text));
            Assert.Equal(string.Empty, PdfContrast.CreateContrastPdfFile(broken));
            // The failed parse leaves no output file behind.
            Assert.False(File.Exists(Path.Combine(_folder, "broken_HighContrast.pdf")));
        }
    }
}
