''' <summary>
''' Turns a PDF into one TIFF per page (page_1.tif, page_2.tif, ...) and those TIFFs back into a
''' PDF (roundtrip.pdf), all in the output folder.
''' Usage: dotnet run --project examples/PdfToTiff -- input.pdf outputFolder [bitsPerChannel]
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: PdfToTiff input.pdf outputFolder [bitsPerChannel: 1 (bilevel grey, default), 4 or 8 (colour)]")
            Return 2
        End If
        Dim bits As Integer = If(args.Length > 2, CInt(args(2)), 1)
        IO.Directory.CreateDirectory(args(1))

        Dim converter As New PDF(args(1))
        Dim fileMayBeCorrupt As Boolean
        Dim pages As List(Of AbcDocEntry) = converter.ToTIFF_Parallel(args(0), Environment.ProcessorCount, False, False, bits, fileMayBeCorrupt)
        For Each page In pages
            Dim tiffPath = IO.Path.Combine(args(1), "page_" & page._pageNumber & ".tif")
            IO.File.WriteAllBytes(tiffPath, page._aByte)
            Console.WriteLine(tiffPath & "  " & page._aByte.Length & " bytes")
        Next

        Dim pdfPath = IO.Path.Combine(args(1), "roundtrip.pdf")
        IO.File.WriteAllBytes(pdfPath, converter.TIFFToPDF(pages.Select(Function(p) p._aByte).ToList()))
        Console.WriteLine(pdfPath & "  " & pages.Count & " pages")
        Return 0
    End Function

End Module
