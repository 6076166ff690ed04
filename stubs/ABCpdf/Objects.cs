// Stand-in for WebSupergoo.ABCpdf11.Objects (ABCpdf 11, not served here): the Doc's objects by
// number, handed on to PDFsharp's objects.
using PdfSharp.Pdf;

namespace WebSupergoo.ABCpdf11.Objects
{
    public class ObjectSoup
    {
        private readonly PdfDocument _pdf;

        internal ObjectSoup(PdfDocument pdf) { _pdf = pdf; }

        public IndirectObject this[int id]
        {
            get
            {
                var dict = (PdfDictionary)_pdf.Internals.GetObject(new PdfObjectID(id));
                return dict.Stream != null ? new StreamObject(dict) : new IndirectObject(dict);
            }
        }
    }

    public class IndirectObject
    {
        internal readonly PdfDictionary Dictionary;

        internal IndirectObject(PdfDictionary dictionary) { Dictionary = dictionary; }
    }

    public class StreamObject : IndirectObject
    {
        internal StreamObject(PdfDictionary dictionary) : base(dictionary) { }

        /// <summary>Replaces the stream's data with these bytes, unfiltered.</summary>
        public void SetData(byte[] data)
        {
            Dictionary.Stream.Value = data;
            Dictionary.Elements.SetInteger("/Length", data.Length);
        }
    }
}
