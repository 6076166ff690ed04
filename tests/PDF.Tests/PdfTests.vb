''' <summary>
''' Checks the PDF converter in both directions: splitting a PDF into one TIFF per page, and
''' building a PDF from a list of TIFF or PDF pages. The pages from MakePdf differ in width, so page
''' order can be read from image and page sizes. Failure cases check that the corrupt flag is set
''' through the argument and that the exception message says so.
''' </summary>
Public Class PdfTests

    ''' <summary>
    ''' Covers one and several pages, each at 1-bit and at a colour depth.
    ''' </summary>
    <Theory>
    <InlineData(1, 1)>
    <InlineData(1, 8)>
    <InlineData(3, 1)>
    <InlineData(3, 4)>
    Public Sub ToTIFF_Parallel_GivesOne300DpiTiffPerPageInOrder(pages As Integer, bits As Integer)
        Dim folder = NewFolder()
        Dim pdfPath = MakePdf(IO.Path.Combine(folder, "in.pdf"), pages)
        Dim corrupt As Boolean

        ' corrupt is read after the call, so the method reports through that argument.
        Dim entries = New PDF(folder).ToTIFF_Parallel(pdfPath, 2, False, False, bits, corrupt)

        Assert.False(corrupt)
        Assert.Equal(Enumerable.Range(1, pages), entries.Select(Function(e) e._pageNumber))
        For Each entry In entries
            Using image As New MagickImage(entry._aByte)
                Assert.Equal(MagickFormat.Tiff, image.Format)
                Assert.Equal(300.0, image.Density.X)
                ' Worked example: page 2 is 400 points, and 400 * 300 / 72 = 1666.67, which CUInt
                ' rounds to 1667 pixels. Page 1 is 300 points, which gives exactly 1250 pixels.
                Assert.Equal(CUInt((200 + 100 * entry._pageNumber) * 300 / 72), image.Width)
                If bits = 1 Then
                    Assert.Equal(ColorSpace.Gray, image.ColorSpace)
                    Assert.Equal(1UI, image.Depth)
                Else
                    Assert.Equal(ColorSpace.sRGB, image.ColorSpace)
                End If
            End Using
        Next
        ' Only the single-page branch flags colour pages.
        Assert.Equal(pages = 1 AndAlso bits > 1, entries(0)._preserveColorOnPage)
    End Sub

    ''' <summary>
    ''' When the flag is True, the input is a valid one-page PDF, so the failure must come from the
    ''' branch that flag selects. When it is False, the file is plain text.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ToTIFF_Parallel_UnreadablePdfOrRefusedAsposeLicence_SetsCorruptFlagAndThrows(useAspose As Boolean)
        Dim folder = NewFolder()
        Dim pdfPath = If(useAspose, MakePdf(IO.Path.Combine(folder, "in.pdf"), 1), IO.Path.Combine(folder, "bad.pdf"))
        If Not useAspose Then IO.File.WriteAllText(pdfPath, "not a pdf at all")
        Dim converter As New PDF(folder)
        Dim corrupt As Boolean

        ' Assert.Throws requires exactly Exception, not a subclass of it.
        Dim ex = Assert.Throws(Of Exception)(Sub() converter.ToTIFF_Parallel(pdfPath, 2, useAspose, False, 1, corrupt))

        Assert.True(corrupt)
        Assert.Contains("File may be corrupt", ex.Message)
    End Sub

    <Fact>
    Public Sub TIFFToPDF_GivesOnePagePerTiffOrCitationPdfInOrder()
        Dim folder = NewFolder()
        Dim citation = IO.File.ReadAllBytes(MakePdf(IO.Path.Combine(folder, "citation.pdf"), 1))
        ' TIFF bytes and PDF bytes are mixed in one list. The PDF in the middle tests that its
        ' page is taken over at its own size and in its place.
        Dim tiffs As New List(Of Byte()) From {MakeTiff(600, 900), citation, MakeTiff(300, 300)}

        Dim bytes = New PDF(folder).TIFFToPDF(tiffs)

        Using doc = PdfReader.Open(New IO.MemoryStream(bytes), PdfDocumentOpenMode.Import)
            ' 300 dpi: 600 pixels are 144 points; the citation page is 300 by 300 points.
            Assert.Equal({144.0, 300.0, 72.0}, doc.Pages.Cast(Of PdfPage).Select(Function(p) Math.Round(p.Width.Point)))
            ' 900 pixels at 300 dpi are 3 inches, which is 216 points. 300 pixels are 1 inch,
            ' which is 72 points.
            Assert.Equal({216.0, 300.0, 72.0}, doc.Pages.Cast(Of PdfPage).Select(Function(p) Math.Round(p.Height.Point)))
        End Using
    End Sub

End Class
