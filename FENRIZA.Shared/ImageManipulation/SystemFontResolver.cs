using System.Diagnostics;
using System.IO;
using PdfSharp.Fonts;

namespace FENRIZA.Shared.ImageManipulation
{
    /// <summary>
    /// Gives PDFsharp the TrueType font that fontconfig (fc-match) picks for a family name, so a
    /// name such as "Arial" gets its nearest installed match.
    /// </summary>
    internal class SystemFontResolver : IFontResolver
    {
        public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
        {
            string style = (bold ? "Bold " : "") + (italic ? "Italic" : "");
            var start = new ProcessStartInfo("fc-match", $"-f %{{file}} \"{familyName}:fontformat=TrueType{(style.Length > 0 ? ":style=" + style.Trim() : "")}\"")
            {
                RedirectStandardOutput = true,
                UseShellExecute = false
            };
            using var process = Process.Start(start);
            string file = process.StandardOutput.ReadToEnd().Trim();
            process.WaitForExit();
            return File.Exists(file) ? new FontResolverInfo(file) : null;
        }

        public byte[] GetFont(string faceName)
        {
            return File.ReadAllBytes(faceName);
        }
    }
}
