''' <summary>
''' Makes the PDFs and TIFFs the tests read, in a folder of their own.
''' </summary>
Friend Module TestFiles

    Function NewFolder() As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "PdfTests_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A PDF whose page i is (200 + 100 * i) points wide and 300 high, with a red block on it, so
    ''' page order shows in the page sizes.
    ''' </summary>
    Function MakePdf(path As String, pages As Integer) As String
        Using doc As New PdfDocument()
            For i = 1 To pages
                Dim page = doc.AddPage()
                page.Width = PdfSharp.Drawing.XUnit.FromPoint(200 + 100 * i)
                page.Height = PdfSharp.Drawing.XUnit.FromPoint(300)
                Using g = XGraphics.FromPdfPage(page)
                    g.DrawRectangle(XBrushes.Red, 20, 20, 100, 100)
                End Using
            Next
            doc.Save(path)
        End Using
        Return path
    End Function

    ''' <summary>A 300 dpi bilevel TIFF of the given size in pixels with a black block on it.</summary>
    Function MakeTiff(width As Integer, height As Integer) As Byte()
        Using image As New MagickImage(MagickColors.White, CUInt(width), CUInt(height))
            image.Draw(New Drawables().FillColor(MagickColors.Black).Rectangle(10, 10, 100, 100))
            image.Density = New Density(300, 300, DensityUnit.PixelsPerInch)
            image.Depth = 1
            image.Settings.Compression = CompressionMethod.Group4
            Return image.ToByteArray(MagickFormat.Tif)
        End Using
    End Function

End Module
