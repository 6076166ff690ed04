using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using WebSupergoo.ABCpdf11;

namespace FENRIZA.Shared.ImageManipulation
{
    /// <summary>
    /// PDF pages for the conversion service: building a PDF from images, page counts, splitting and
    /// merging pages (PDFsharp), and PDF/A through Ghostscript's pdfwrite.
    /// </summary>
    public static class PDFHelper
    {
        private const string abcLicense = "YOUR-ABCPDF-LICENSE-KEY";

        private static string _workingDirectory = Path.GetTempPath();

        /// <summary>Installs the ABCpdf redistribution licence; returns whether it took.</summary>
        public static bool InstallLicense()
        {
            return XSettings.InstallRedistributionLicense(abcLicense);
        }

        /// <summary>Sets the folder, created if missing, that holds Ghostscript's work files.</summary>
        public static void Initialize(string workingDirectory)
        {
            Directory.CreateDirectory(workingDirectory);
            _workingDirectory = workingDirectory;
        }

        /// <summary>
        /// Adds a page to the doc sized to the image at its own resolution and fills it with the
        /// image; setData gives the image its bytes, frame picks its page (from 0).
        /// </summary>
        public static void AddImageToPdf(Doc doc, Action<XImage> setData, int frame)
        {
            XImage image = new XImage();
            setData(image);
            image.Frame = frame;
            doc.AddPage();
            doc.MediaBox.String = image.Bounds.String;
            doc.Rect.String = doc.MediaBox.String;
            doc.AddImageObject(image);
        }

        /// <summary>
        /// The doc's PDF. With convertToPdfA or linearize the bytes pass through Ghostscript, which
        /// then keeps colour only with preserveColor and draws annotations into the pages with
        /// flattenAnnotations.
        /// </summary>
        public static byte[] GetPDFBytes(Doc doc, bool convertToPdfA, bool preserveColor, bool flattenAnnotations, bool linearize)
        {
            byte[] pdf = doc.GetData();
            if (convertToPdfA || linearize)
            {
                pdf = Ghostscript(pdf, convertToPdfA, preserveColor, flattenAnnotations, linearize);
            }
            return pdf;
        }

        /// <summary>
        /// A PDF/A-2b copy of the PDF, in colour with preserveColor (else grey), with annotations
        /// drawn into the pages when flattenAnnotations is set.
        /// </summary>
        public static byte[] PDFToPDFA(byte[] pdf, bool preserveColor, bool flattenAnnotations)
        {
            return Ghostscript(pdf, true, preserveColor, flattenAnnotations, false);
        }

        public static int GetPageCount(byte[] pdf)
        {
            using (PdfDocument document = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import))
            {
                return document.PageCount;
            }
        }

        public static bool IsPDF(byte[] data)
        {
            return data != null && data.Length >= 5 && Encoding.ASCII.GetString(data, 0, 5) == "%PDF-";
        }

        /// <summary>One single-page PDF per page, in page order.</summary>
        public static List<byte[]> SplitPDFPages(byte[] pdf)
        {
            List<byte[]> pages = new List<byte[]>();
            using (PdfDocument document = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import))
            {
                foreach (PdfPage page in document.Pages)
                {
                    using (PdfDocument single = new PdfDocument())
                    {
                        single.AddPage(page);
                        pages.Add(Save(single));
                    }
                }
            }
            return pages;
        }

        /// <summary>One PDF with the pages of every given PDF, in the given order.</summary>
        public static byte[] MergePDFPages(IEnumerable<byte[]> pdfs)
        {
            using (PdfDocument merged = new PdfDocument())
            {
                foreach (byte[] pdf in pdfs)
                {
                    using (PdfDocument document = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import))
                    {
                        foreach (PdfPage page in document.Pages)
                        {
                            merged.AddPage(page);
                        }
                    }
                }
                return Save(merged);
            }
        }

        private static byte[] Save(PdfDocument document)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                document.Save(stream, false);
                return stream.ToArray();
            }
        }

        // PDF/A needs an output intent; this PostScript adds one from Ghostscript's own ICC profile.
        private const string OutputIntent =
            "/ICCProfile currentuserparams /ICCProfilesDir get ({0}) concatstrings def " +
            "[/_objdef {{icc_PDFA}} /type /stream /OBJ pdfmark " +
            "[{{icc_PDFA}} << /N {1} >> /PUT pdfmark " +
            "[{{icc_PDFA}} ICCProfile (r) file /PUT pdfmark " +
            "[/_objdef {{OutputIntent_PDFA}} /type /dict /OBJ pdfmark " +
            "[{{OutputIntent_PDFA}} << /Type /OutputIntent /S /GTS_PDFA1 /DestOutputProfile {{icc_PDFA}} /OutputConditionIdentifier ({2}) >> /PUT pdfmark " +
            "[{{Catalog}} << /OutputIntents [ {{OutputIntent_PDFA}} ] >> /PUT pdfmark";

        private static byte[] Ghostscript(byte[] pdf, bool pdfA, bool preserveColor, bool flattenAnnotations, bool linearize)
        {
            string input = Path.Combine(_workingDirectory, Guid.NewGuid().ToString("N") + ".pdf");
            string output = Path.Combine(_workingDirectory, Guid.NewGuid().ToString("N") + ".pdf");
            try
            {
                // The service clears the working folder after every pass, so it is made again here.
                Directory.CreateDirectory(_workingDirectory);
                File.WriteAllBytes(input, pdf);
                StringBuilder arguments = new StringBuilder("-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE=pdfwrite");
                arguments.Append(preserveColor ? " -sColorConversionStrategy=RGB" : " -sColorConversionStrategy=Gray -sProcessColorModel=DeviceGray");
                if (flattenAnnotations) arguments.Append(" -dPreserveAnnots=false");
                if (linearize) arguments.Append(" -dFastWebView=true");
                arguments.AppendFormat(" -sOutputFile=\"{0}\"", output);
                if (pdfA)
                {
                    arguments.Append(" -dPDFA=2 -dPDFACompatibilityPolicy=1 -c \"");
                    arguments.AppendFormat(CultureInfo.InvariantCulture, OutputIntent, preserveColor ? "srgb.icc" : "default_gray.icc", preserveColor ? 3 : 1, preserveColor ? "sRGB" : "Gray");
                    arguments.Append("\"");
                }
                arguments.AppendFormat(" -f \"{0}\"", input);

                ProcessStartInfo gs = new ProcessStartInfo("gs", arguments.ToString()) { RedirectStandardError = true, RedirectStandardOutput = true };
                using (Process process = Process.Start(gs))
                {
                    string messages = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
                    process.WaitForExit();
                    // An input Ghostscript can't open still exits 0 with a blank page; it says so.
                    if (process.ExitCode != 0 || !File.Exists(output) || messages.Contains("Couldn't initialise file"))
                    {
                        throw new InvalidOperationException("Ghostscript could not convert the PDF: " + messages);
                    }
                }
                return File.ReadAllBytes(output);
            }
            finally
            {
                File.Delete(input);
                File.Delete(output);
            }
        }
    }
}
