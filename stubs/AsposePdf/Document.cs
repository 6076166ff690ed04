// Stand-in for Aspose.Pdf.Document, Aspose.Pdf.Devices and the enums the code names (Aspose.Pdf,
// a paid licence not used here). They exist only so the code compiles: nothing gets past
// License.SetLicense, so none of them does any work.
using System;
using System.IO;

namespace Aspose.Pdf
{
    public enum ColorType { Rgb, Undefined }

    public class Page
    {
        public ColorType ColorType => throw new NotSupportedException("Aspose.Pdf stand-in: needs a licence.");
    }

    public class PageCollection
    {
        public int Count => throw new NotSupportedException("Aspose.Pdf stand-in: needs a licence.");
        public Page this[int index] => throw new NotSupportedException("Aspose.Pdf stand-in: needs a licence.");
    }

    public class Document
    {
        public Document(string filename)
        {
            throw new NotSupportedException("Aspose.Pdf stand-in: needs a licence.");
        }

        public PageCollection Pages { get; }
    }
}

namespace Aspose.Pdf.Devices
{
    public enum CompressionType { LZW, CCITT4 }
    public enum ColorDepth { Format8bpp, Format4bpp, Format1bpp }

    public class Resolution
    {
        public Resolution(int value) { }
    }

    public class TiffSettings
    {
        public CompressionType Compression { get; set; }
        public ColorDepth Depth { get; set; }
        public int Shape { get; set; }
        public bool SkipBlankPages { get; set; }
    }

    public class TiffDevice
    {
        public TiffDevice(Resolution resolution, TiffSettings settings) { }

        public void Process(Document document, int fromPage, int toPage, Stream output)
        {
            throw new NotSupportedException("Aspose.Pdf stand-in: needs a licence.");
        }
    }
}
