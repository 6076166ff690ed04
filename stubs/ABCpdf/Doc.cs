// Stand-in for WebSupergoo.ABCpdf11.Doc (ABCpdf 11, not served here): a PDF document handed on to
// PDFsharp. Pages are numbered from 1; objects are named by their object numbers.
using System;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.Advanced;
using PdfSharp.Pdf.IO;
using WebSupergoo.ABCpdf11.Objects;

namespace WebSupergoo.ABCpdf11
{
    public class Doc : IDisposable
    {
        private PdfDocument _pdf = new PdfDocument();

        public Doc()
        {
            Rendering = new XRendering(this);
        }

        public XRendering Rendering { get; }

        /// <summary>The area that drawing and rendering use, in points.</summary>
        public XRect Rect { get; } = new XRect();

        public ObjectSoup ObjectSoup => new ObjectSoup(_pdf);

        public int PageCount => _pdf.PageCount;

        /// <summary>The current page, counting from 1.</summary>
        public int PageNumber { get; set; }

        /// <summary>The object number of the current page.</summary>
        public int Page => PdfInternals.GetObjectNumber(CurrentPage);

        public XRect MediaBox => new XRect(ToBox(CurrentPage.MediaBox), b => CurrentPage.MediaBox = new PdfRectangle(new XPoint(b[0], b[1]), new XPoint(b[2], b[3])));

        /// <summary>The current page's crop box, its media box when it has none.</summary>
        public XRect CropBox => new XRect(ToBox(CurrentPage.HasCropBox ? CurrentPage.CropBox : CurrentPage.MediaBox), b => CurrentPage.CropBox = new PdfRectangle(new XPoint(b[0], b[1]), new XPoint(b[2], b[3])));

        private PdfPage CurrentPage => _pdf.Pages[PageNumber - 1];

        private static double[] ToBox(PdfRectangle r) => new[] { r.X1, r.Y1, r.X2, r.Y2 };

        public void Read(string path)
        {
            _pdf = PdfReader.Open(path, PdfDocumentOpenMode.Modify);
            PageNumber = 1;
            Rect.String = MediaBox.String;
        }

        public void Save(string path)
        {
            File.WriteAllBytes(path, GetData());
        }

        /// <summary>
        /// The document as PDF bytes. PDFsharp saves a document once, so it is read back from
        /// these bytes to go on working (object numbers may change).
        /// </summary>
        public byte[] GetData()
        {
            using var stream = new MemoryStream();
            _pdf.Save(stream, false);
            _pdf = PdfReader.Open(new MemoryStream(stream.ToArray()), PdfDocumentOpenMode.Modify);
            return stream.ToArray();
        }

        /// <summary>Adds a page after the last and makes it current; returns its object number.</summary>
        public int AddPage()
        {
            _pdf.AddPage();
            PageNumber = _pdf.PageCount;
            return Page;
        }

        /// <summary>Draws the image's frame into Rect on the current page.</summary>
        public void AddImageObject(XImage image)
        {
            using PdfSharp.Drawing.XImage picture = image.Load(out _, out _);
            double[] media = ToBox(CurrentPage.MediaBox), r = Rect.Box;
            using XGraphics gfx = XGraphics.FromPdfPage(CurrentPage);
            gfx.DrawImage(picture, r[0] - media[0], media[3] - r[3], r[2] - r[0], r[3] - r[1]);
        }

        /// <summary>Adds the object that the text describes; returns its object number.</summary>
        public int AddObject(string text)
        {
            var item = (PdfObject)ObjectText.Parse(_pdf, text);
            _pdf.Internals.AddObject(item);
            return PdfInternals.GetObjectNumber(item);
        }

        // A path names keys from the object down, "*" after a key creating a missing dictionary;
        // "[n]" picks an array entry; ":Ref" and ":Type" ask for the reference or the kind of value.
        private static readonly Regex PathForm = new Regex(@"^(?<keys>(/[^/\[:]+)+)(\[(?<index>\d+)\])?(:(?<kind>\w+))?$");

        /// <summary>Reads the value at the path as text; "" when it is absent.</summary>
        public string GetInfo(int id, string path)
        {
            PdfItem value = Find(id, path, false, out PdfDictionary dict, out string key, out Match form);
            if (value == null) return string.Empty;
            switch (form.Groups["kind"].Value)
            {
                case "Type":
                    return value is PdfReference ? "Ref" : value is PdfArray ? "Array" : value is PdfDictionary ? "Dict" : value.GetType().Name.Replace("Pdf", "");
                case "Ref":
                    return value is PdfReference reference ? reference.ObjectNumber.ToString(CultureInfo.InvariantCulture) : string.Empty;
                default:
                    return value is PdfReference r ? r.ObjectNumber + " " + r.GenerationNumber + " R" : value.ToString();
            }
        }

        public void SetInfo(int id, string path, int value)
        {
            SetInfo(id, path, value.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Sets the value at the path: with ":Ref" a reference to that object number, else the
        /// object the text describes. With "[n]" the value replaces entry n of the array.
        /// </summary>
        public void SetInfo(int id, string path, string value)
        {
            Find(id, path, true, out PdfDictionary dict, out string key, out Match form);
            PdfItem item = form.Groups["kind"].Value == "Ref"
                ? _pdf.Internals.GetObject(new PdfObjectID(int.Parse(value, CultureInfo.InvariantCulture))).ReferenceNotNull
                : ObjectText.Parse(_pdf, value);
            if (form.Groups["index"].Success)
                ((PdfArray)Resolve(dict.Elements[key])).Elements[int.Parse(form.Groups["index"].Value)] = item;
            else
                dict.Elements[key] = item;
        }

        private PdfItem Find(int id, string path, bool create, out PdfDictionary dict, out string key, out Match form)
        {
            form = PathForm.Match(path);
            string[] keys = form.Groups["keys"].Value.Split('/', StringSplitOptions.RemoveEmptyEntries);
            dict = (PdfDictionary)_pdf.Internals.GetObject(new PdfObjectID(id));
            key = null;
            for (int k = 0; k < keys.Length; k++)
            {
                key = "/" + keys[k].TrimEnd('*');
                if (k == keys.Length - 1) break;
                PdfItem next = Resolve(dict.Elements[key]);
                if (next == null && create && keys[k].EndsWith('*'))
                {
                    next = new PdfDictionary(_pdf);
                    dict.Elements[key] = next;
                }
                if (next is not PdfDictionary nextDict) return null;
                dict = nextDict;
            }
            PdfItem value = dict.Elements[key];
            if (form.Groups["index"].Success)
                value = Resolve(value) is PdfArray array && array.Elements.Count > int.Parse(form.Groups["index"].Value)
                    ? array.Elements[int.Parse(form.Groups["index"].Value)] : null;
            return value;
        }

        private static PdfItem Resolve(PdfItem item) => item is PdfReference reference ? reference.Value : item;

        /// <summary>Drops the document, leaving an empty one.</summary>
        public void Clear()
        {
            _pdf.Dispose();
            _pdf = new PdfDocument();
            PageNumber = 0;
        }

        public void Dispose()
        {
            _pdf.Dispose();
        }
    }
}
