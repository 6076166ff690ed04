Imports FENRIZA.Shared.ImageManipulation

''' <summary>PDFHelper as bDocuments uses it.</summary>
Public Class PDFHelperTests

    ''' <summary>
    ''' MakePdf makes page i 200 + 100 * i points wide, so three pages are 300, 400 and 500 points.
    ''' Seeing those widths after split and merge proves that both the page count and the page order
    ''' survive.
    ''' </summary>
    <Fact>
    Public Sub PageCountIsPdfSplitAndMerge_KeepThePages()
        Dim folder = NewFolder()
        Dim pdf = IO.File.ReadAllBytes(MakePdf(IO.Path.Combine(folder, "in.pdf"), 3))

        Assert.Equal(3, PDFHelper.GetPageCount(pdf))
        Assert.True(PDFHelper.IsPDF(pdf))
        ' A TIFF's bytes must not pass as a PDF.
        Assert.False(PDFHelper.IsPDF(MakeTiff(50, 50)))

        Dim pages = PDFHelper.SplitPDFPages(pdf)
        Assert.Equal({1, 1, 1}, pages.Select(Function(p) PDFHelper.GetPageCount(p)))
        Dim merged = PDFHelper.MergePDFPages(pages)
        Using doc = PdfReader.Open(New IO.MemoryStream(merged), PdfDocumentOpenMode.Import)
            Assert.Equal({300.0, 400.0, 500.0}, doc.Pages.Cast(Of PdfPage).Select(Function(p) p.Width.Point))
        End Using
    End Sub

    <Fact>
    Public Sub PDFToPDFA_DeclaresPdfAWithAnOutputIntentAndKeepsThePages()
        Dim folder = NewFolder()
        ' Each conversion test first calls Initialize with a folder inside its own fresh test
        ' folder.
        PDFHelper.Initialize(IO.Path.Combine(folder, "PDF"))
        Dim pdf = IO.File.ReadAllBytes(MakePdf(IO.Path.Combine(folder, "in.pdf"), 2))

        Dim pdfa = PDFHelper.PDFToPDFA(pdf, True, False)

        Assert.Equal(2, PDFHelper.GetPageCount(pdfa))
        Using doc = PdfReader.Open(New IO.MemoryStream(pdfa), PdfDocumentOpenMode.Import)
            ' PDF/A conformance is declared in the XMP metadata stream referenced from the
            ' catalog. The value part 2 marks PDF/A-2.
            Dim metadata = DirectCast(doc.Internals.Catalog.Elements.GetReference("/Metadata").Value, PdfDictionary)
            Assert.Contains("pdfaid:part='2'", Text.Encoding.UTF8.GetString(metadata.Stream.UnfilteredValue))
            Assert.NotNull(doc.Internals.Catalog.Elements.GetArray("/OutputIntents"))
        End Using
    End Sub

    <Fact>
    Public Sub PDFToPDFA_ThrowsOnAPdfGhostscriptCannotRead()
        PDFHelper.Initialize(IO.Path.Combine(NewFolder(), "PDF"))
        ' The header looks like a PDF, but the body has no objects. So the input gets past a
        ' header check and still cannot be converted.
        Dim garbage = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & New String("x"c, 2700))

        ' Expects that exact exception type from the failed conversion.
        Assert.Throws(Of InvalidOperationException)(Function() PDFHelper.PDFToPDFA(garbage, True, False))
    End Sub

End Class
