/*
 * Runs text recognition through external programs, each call working in its own scratch folder
 * under a shared working folder that Initialize can replace. OCRPDF renders PDF pages to grey PNGs
 * with Ghostscript, has Tesseract turn the page list into a text-only PDF, and lays each of its
 * pages over the matching original page with PDFsharp. OCRTiffs runs Tesseract on each image entry
 * in parallel, keeps PDF entries unchanged, and joins all pages in entry order, optionally through
 * PDFHelper's PDF/A conversion. Both delete their scratch folder even when a program fails.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace FENRIZA.Shared.ImageManipulation
{
    /// <summary>
    /// Text recognition handed on to Tesseract (Debian tesseract-ocr, English); PDF pages are
    /// rendered for it with Ghostscript.
    /// </summary>
    public static class OCR
    {
        /// <summary>
        /// Dots per inch for Ghostscript's page rendering.
        /// </summary>
        private const int Resolution = 300;
        private static string _workingFolder = Path.Combine(Path.GetTempPath(), "OCR");

        public static void Initialize(string folder)
        {
            Directory.CreateDirectory(folder);
            _workingFolder = folder;
        }

        /// <summary>
        /// Returns the PDF with an invisible text layer laid over each page; what the pages show is
        /// kept as it is.
        /// </summary>
        public static byte[] OCRPDF(byte[] pdf)
        {
            string folder = NewFolder();
            try
            {
                string input = Path.Combine(folder, "in.pdf");
                File.WriteAllBytes(input, pdf);
                Run("gs", $"-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE=pnggray -r{Resolution} -o \"{Path.Combine(folder, "p%05d.png")}\" \"{input}\"");
                string list = Path.Combine(folder, "pages.txt");
                // Ordinal sort keeps page order only because Ghostscript pads page numbers to five
                // digits: p00002.png sorts before p00010.png.
                File.WriteAllLines(list, Directory.GetFiles(folder, "p*.png").OrderBy(f => f, StringComparer.Ordinal));
                // textonly_pdf=1 leaves the page images out, so text.pdf holds just the invisible
                // text, one page per PNG in list order.
                Run("tesseract", $"\"{list}\" \"{Path.Combine(folder, "text")}\" -l eng -c textonly_pdf=1 pdf");

                using var document = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Modify);
                using var text = XPdfForm.FromFile(Path.Combine(folder, "text.pdf"));
                for (int i = 0; i < document.PageCount; i++)
                {
                    PdfPage page = document.Pages[i];
                    // XPdfForm counts pages from 1, so page i of the document takes text page i +
                    // 1.
                    text.PageNumber = i + 1;
                    // Append draws on top of the page's existing content instead of replacing it.
                    using var gfx = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append);
                    // Stretching the text page to the original's size in points lines the text up
                    // with what the page shows.
                    gfx.DrawImage(text, 0, 0, page.Width.Point, page.Height.Point);
                }
                return Save(document);
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        /// <summary>
        /// One PDF of the pages in their order: image pages are recognised, each becoming a page
        /// of its image with the text behind it; the entries whose zero-based positions are in
        /// pdfSequences are PDFs already and are taken as they are. With pdfA the result is
        /// converted to PDF/A.
        /// </summary>
        public static byte[] OCRTiffs(List<byte[]> pages, bool pdfA, List<int> pdfSequences)
        {
            string folder = NewFolder();
            try
            {
                var parts = new byte[pages.Count][];
                // Each index writes only its own files and its own slot of parts, so the
                // iterations share no output.
                System.Threading.Tasks.Parallel.For(0, pages.Count, i =>
                {
                    if (pdfSequences.Contains(i))
                    {
                        parts[i] = pages[i];
                        return;
                    }
                    string image = Path.Combine(folder, $"{i}.img");
                    File.WriteAllBytes(image, pages[i]);
                    // Tesseract adds .pdf to the output base, which gives the name read back
                    // below.
                    Run("tesseract", $"\"{image}\" \"{Path.Combine(folder, i.ToString())}\" -l eng pdf");
                    parts[i] = File.ReadAllBytes(Path.Combine(folder, $"{i}.pdf"));
                });

                using var result = new PdfDocument();
                // Parts are joined in index order, so pages keep the input order whatever order
                // the parallel work finished in.
                foreach (byte[] part in parts)
                {
                    // PDFsharp only copies pages into another document from one opened in Import
                    // mode.
                    using var source = PdfReader.Open(new MemoryStream(part), PdfDocumentOpenMode.Import);
                    foreach (PdfPage page in source.Pages)
                    {
                        result.AddPage(page);
                    }
                }
                byte[] bytes = Save(result);
                return pdfA ? PDFHelper.PDFToPDFA(bytes, true, false) : bytes;
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        private static byte[] Save(PdfDocument document)
        {
            using var stream = new MemoryStream();
            // false leaves the stream open so ToArray can still read it.
            document.Save(stream, false);
            return stream.ToArray();
        }

        private static string NewFolder()
        {
            // A GUID name keeps concurrent calls from sharing files.
            string folder = Path.Combine(_workingFolder, Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        private static void Run(string program, string arguments)
        {
            var start = new ProcessStartInfo(program, arguments)
            {
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false
            };
            using var process = Process.Start(start);
            // Standard output is drained in the background while standard error is read, so
            // neither pipe can fill and stall the program.
            process.StandardOutput.ReadToEndAsync();
            string errors = process.StandardError.ReadToEnd();
            process.WaitForExit();
            if (process.ExitCode != 0)
            {
                throw new Exception($"{program} failed ({process.ExitCode}): {errors}");
            }
        }
    }
}
