using System;
using System.IO;
using WebSupergoo.ABCpdf11;

namespace DaldeRex
{
	public class PdfContrast
	{
		public static string CreateContrastPdfFile(string inputFile)
		{
		
			string outfile = string.Empty;
			
			if (inputFile.ToLower().EndsWith(".pdf") == false)
			{
				// not a pdf file, nothing to do
				return outfile;
			}

		   	try
			{
				outfile = Path.GetDirectoryName(inputFile);
				outfile = Path.Combine(outfile, Path.GetFileNameWithoutExtension(inputFile) + "_HighContrast.pdf");

				if (File.Exists(outfile) == true)
				{
					// remove any previously created high contrast pdf
					File.Delete(outfile);
				}

				using Doc inDoc = new Doc();
				inDoc.Read(inputFile);
           		for (int pageNo = 1; pageNo <= inDoc.PageCount; pageNo++)
				{
					// Pages are numbered from 1, and AddXFer works on the page selected here.
					inDoc.PageNumber = pageNo;

					// This function adds additional contrast
					addXFerFunction(inDoc, "{2 exp}");
				}
				inDoc.Save(outfile);
			}

		   	catch
			{
				// we don't want to thrown an exception we just want to return an empty string.
				outfile = string.Empty;
			}

			// Callers get either the path of an existing file or an empty string.
			if (File.Exists(outfile) == false)
			{
				outfile = string.Empty;
			}
			return outfile;
		}

		private static void addXFerFunction(Doc inDoc, string inFunc)
		{
			if (inFunc.Length <= 0)
			{ // no op if not valid
				return;
			}
			XFerFunction xfsSetup = new XFerFunction(inDoc);

			xfsSetup.AddXFer(inFunc);
			return;
		}
	}
}
