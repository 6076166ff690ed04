// Part of the stand-in for WebSupergoo.ABCpdf11 (ABCpdf 11, not served here): reads PDF object
// text such as "<</Type /ExtGState>>" or "[12 0 R 5 0 R]" into PDFsharp objects.
using System;
using System.Globalization;
using System.Text;
using PdfSharp.Pdf;

namespace WebSupergoo.ABCpdf11
{
    internal static class ObjectText
    {
        /// <summary>Reads one object; a dictionary followed by "stream ... endstream" gets that stream.</summary>
        public static PdfItem Parse(PdfDocument pdf, string text)
        {
            int i = 0;
            PdfItem item = ReadItem(pdf, text, ref i);
            SkipSpace(text, ref i);
            if (item is PdfDictionary dict && text.Substring(i).StartsWith("stream"))
            {
                int start = text.IndexOf('\n', i) + 1;
                int end = text.IndexOf("endstream", start, StringComparison.Ordinal);
                dict.CreateStream(Encoding.Latin1.GetBytes(text.Substring(start, end - start)));
            }
            return item;
        }

        private static PdfItem ReadItem(PdfDocument pdf, string s, ref int i)
        {
            SkipSpace(s, ref i);
            if (s.Substring(i).StartsWith("<<"))
            {
                var dict = new PdfDictionary(pdf);
                i += 2;
                while (SkipSpace(s, ref i) && !s.Substring(i).StartsWith(">>"))
                {
                    string key = ((PdfName)ReadItem(pdf, s, ref i)).Value;
                    dict.Elements[key] = ReadItem(pdf, s, ref i);
                }
                i += 2;
                return dict;
            }
            if (s[i] == '[')
            {
                var array = new PdfArray(pdf);
                i++;
                while (SkipSpace(s, ref i) && s[i] != ']') array.Elements.Add(ReadItem(pdf, s, ref i));
                i++;
                return array;
            }
            int start = i;
            if (s[i] == '/') i++;
            while (i < s.Length && !char.IsWhiteSpace(s[i]) && "/[]<>".IndexOf(s[i]) < 0) i++;
            string token = s.Substring(start, i - start);
            if (token.StartsWith('/')) return new PdfName(token);
            if (token == "true" || token == "false") return new PdfBoolean(token == "true");
            if (int.TryParse(token, NumberStyles.Integer, CultureInfo.InvariantCulture, out int number))
            {
                // "12 0 R" is a reference to object 12.
                int j = i;
                if (SkipSpace(s, ref j) && char.IsDigit(s[j]))
                {
                    while (j < s.Length && char.IsDigit(s[j])) j++;
                    if (SkipSpace(s, ref j) && s[j] == 'R' && (j + 1 == s.Length || !char.IsLetter(s[j + 1])))
                    {
                        i = j + 1;
                        return pdf.Internals.GetObject(new PdfObjectID(number)).ReferenceNotNull;
                    }
                }
                return new PdfInteger(number);
            }
            // Anything that is not a name, boolean, integer, reference, dictionary or array ends
            // up here. So in this stub a literal string such as (abc), a hex string such as <41>
            // or null throws FormatException from double.Parse, whereas ABCpdf reads those PDF
            // objects.
            return new PdfReal(double.Parse(token, CultureInfo.InvariantCulture));
        }

        private static bool SkipSpace(string s, ref int i)
        {
            while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
            return i < s.Length;
        }
    }
}
