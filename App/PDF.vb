''' <summary>
''' Converts PDF files into per-page TIFF images using either Aspose.Pdf or ABCpdf, and builds a PDF
''' from a list of TIFF byte arrays with ABCpdf. ToTIFF_Parallel is the public entry point for
''' PDF-to-TIFF conversion: it picks one of two private engine routines and turns any failure into a
''' generic exception plus a ByRef corruption flag. Both engine routines return one AbcDocEntry per
''' page, in page order. A single-page file is rendered inline. For several pages, every entry is
''' created first and then filled with image bytes by Parallel.ForEach, with the number of workers
''' capped by the caller's core count.
''' </summary>
Public NotInheritable Class PDF

#Region "Inits"

    ''' <summary>
    ''' License string passed to ABCpdf's redistribution installer before any ABCpdf Doc is created,
    ''' in both TIFFToPDF and ToTIFF_ParallelAbcPdf.
    ''' </summary>
    Private Const abcLicense As String = "YOUR-ABCPDF-LICENSE-KEY"

#End Region

#Region "Init Public Property"

    ''' <summary>
    ''' An empty value means no path has been chosen yet; the getter replaces it with the system
    ''' temp folder the first time the property is read.
    ''' </summary>
    Private _TempFilePath As String = String.Empty
    Property TempFilePath() As String
        Get
            ' In Visual Basic, Nothing compares equal to String.Empty, so a Nothing value also
            ' falls back to the temp folder.
            If Me._TempFilePath = String.Empty Then
                Me._TempFilePath = System.IO.Path.GetTempPath
            End If
            Return Me._TempFilePath
        End Get
        Set(ByVal value As String)
            Me._TempFilePath = value
        End Set
    End Property



#End Region

    ''' <summary>
    ''' The argument goes through the property setter, so passing an empty string or Nothing gives
    ''' the system temp folder on the first read.
    ''' </summary>
    Public Sub New(givenTempFilePath As String)
        Me.TempFilePath = givenTempFilePath
    End Sub

#Region "Public Functions"

    Public Function IncreasePdfContrast(pdfFilePathForConvert As String) As String
        ' The helper does all the work; its returned string is passed back unchanged.
        Return DaldeRex.PdfContrast.CreateContrastPdfFile(pdfFilePathForConvert)
    End Function

    ''' <summary>
    ''' Each byte array becomes one image page, in list order; an empty list adds no images before
    ''' the bytes are requested.
    ''' </summary>
    Public Function TIFFToPDF(tiffs As List(Of Byte())) As Byte()

        WebSupergoo.ABCpdf11.XSettings.InstallRedistributionLicense(abcLicense)

        Using theDoc As New WebSupergoo.ABCpdf11.Doc()
            For Each aTIFF In tiffs
                ' The lambda loads the current TIFF's bytes into the image object the helper
                ' supplies; the trailing 0 is passed through unchanged.
                FENRIZA.Shared.ImageManipulation.PDFHelper.AddImageToPdf(theDoc, Sub(img) img.SetData(aTIFF), 0)
            Next
            ' The bytes are taken inside the Using block, before the Doc is disposed.
            Return FENRIZA.Shared.ImageManipulation.PDFHelper.GetPDFBytes(theDoc, False, False, False, False)
        End Using
    End Function

    Public Function ToTIFF_Parallel(filePath As String, cpuCoresToUse As Integer, UseAsposeNotAbcPdfToConvert_PDF_to_Tif As Boolean, UseAcrobatToConvert_PDF_to_Tif As Boolean,
                                    colorBitsPerChannel As Integer, ByRef fileMayBeCorrupt As Boolean) As List(Of AbcDocEntry)

        ' The flag is reset first, so it is True only when the chosen engine throws; the exception
        ' is still rethrown, so a caller sees the flag only if it catches that exception.
        fileMayBeCorrupt = False
        Dim toRet As New List(Of AbcDocEntry)

        Try
            If UseAsposeNotAbcPdfToConvert_PDF_to_Tif Then
                toRet = ToTIFF_ParallelAspose(filePath, cpuCoresToUse, colorBitsPerChannel)
            Else

                toRet = ToTIFF_ParallelAbcPdf(filePath, cpuCoresToUse, colorBitsPerChannel)
            End If
        Catch ex As Exception
            fileMayBeCorrupt = True
            Throw New Exception("Error: File may be corrupt or conversion engine may be defective.  Send file to FENRIZA Support.")
        End Try

        Return toRet

    End Function

    ''' <summary>
    ''' Every TiffDevice here renders at 300 dpi. The output defaults to 1 bpp with CCITT4
    ''' compression, and colour is used only when both the caller and the page's colour type allow
    ''' it.
    ''' </summary>
    Private Function ToTIFF_ParallelAspose(filePath As String, cpuCoresToUse As Integer, colorBitsPerChannel As Integer) As List(Of AbcDocEntry)

        Dim pageCount As Integer = 0
        Dim thisLicense As New Aspose.Pdf.License()
        thisLicense.SetLicense("Aspose.Pdf.lic")

        Dim toRet As New List(Of AbcDocEntry)
        Dim Doc As New Aspose.Pdf.Document(filePath)
        pageCount = Doc.Pages.Count
        ' A document with no pages is rejected here; ToTIFF_Parallel then reports it as possibly
        ' corrupt.
        If pageCount < 1 Then Throw New Exception("Invalid pdf file " & filePath)

        ''special case keep like
        If pageCount = 1 Then
            ' A single page is rendered directly, with no parallel setup.
            Dim rez As New Aspose.Pdf.Devices.Resolution(300)
            Dim tiffSettings As New Aspose.Pdf.Devices.TiffSettings
            tiffSettings.Compression = Aspose.Pdf.Devices.CompressionType.CCITT4
            tiffSettings.Depth = Aspose.Pdf.Devices.ColorDepth.Format1bpp
            ' Colour applies only when more than 1 bit is requested and page 1 is Rgb or
            ' Undefined. For example, 8 gives LZW at 8 bpp, while 2 gives LZW but leaves the depth
            ' at Format1bpp.
            If colorBitsPerChannel > 1 Then
                Select Case Doc.Pages(1).ColorType
                    Case Aspose.Pdf.ColorType.Rgb, Aspose.Pdf.ColorType.Undefined
                        tiffSettings.Compression = Aspose.Pdf.Devices.CompressionType.LZW
                        If colorBitsPerChannel = 4 Then
                            tiffSettings.Depth = Aspose.Pdf.Devices.ColorDepth.Format4bpp
                        ElseIf colorBitsPerChannel = 8 Then
                            tiffSettings.Depth = Aspose.Pdf.Devices.ColorDepth.Format8bpp
                        End If
                End Select
            End If
            tiffSettings.Shape = 0
            tiffSettings.SkipBlankPages = False
            Dim device As New Aspose.Pdf.Devices.TiffDevice(rez, tiffSettings)
            Using strm As New IO.MemoryStream
                device.Process(Doc, 1, 1, strm)
                If colorBitsPerChannel > 1 Then
                    ' The third argument, True, depends only on the requested bits, not on the
                    ' page's colour type.
                    toRet.Add(New AbcDocEntry(1, strm.ToArray, True))
                Else
                    toRet.Add(New AbcDocEntry(1, strm.ToArray))
                End If
            End Using
        End If
        ''END special case

        If pageCount > 1 Then
            ' The first pass only records page numbers and colour flags; the image bytes are
            ' filled in later by the parallel pass.
            For i = 1 To Doc.Pages.Count
                Dim preserveColorOnPage As Boolean = False
                If colorBitsPerChannel > 1 Then
                    Select Case Doc.Pages(i).ColorType
                        Case Aspose.Pdf.ColorType.Rgb, Aspose.Pdf.ColorType.Undefined
                            preserveColorOnPage = True
                    End Select
                End If
                ' Entries are added before any rendering, so list order matches page order
                ' whatever order the workers finish in, and each worker writes only its own entry.
                toRet.Add(New AbcDocEntry(i, preserveColorOnPage))
            Next
            Dim po As New ParallelOptions
            ' .NET treats -1 as unlimited here and throws for 0, so cpuCoresToUse must be -1 or at
            ' least 1.
            po.MaxDegreeOfParallelism = cpuCoresToUse
            Parallel.ForEach(toRet, po, Sub(onePage)
                                            Dim rez As New Aspose.Pdf.Devices.Resolution(300)
                                            Dim tiffSettings As New Aspose.Pdf.Devices.TiffSettings
                                            tiffSettings.Compression = Aspose.Pdf.Devices.CompressionType.CCITT4
                                            tiffSettings.Depth = Aspose.Pdf.Devices.ColorDepth.Format1bpp
                                            ' Uses the same colour rules as the single-page case,
                                            ' but reads the flag computed in the first pass
                                            ' instead of re-reading the page.
                                            If colorBitsPerChannel > 1 And onePage._preserveColorOnPage = True Then
                                                tiffSettings.Compression = Aspose.Pdf.Devices.CompressionType.LZW
                                                If colorBitsPerChannel = 4 Then
                                                    tiffSettings.Depth = Aspose.Pdf.Devices.ColorDepth.Format4bpp
                                                ElseIf colorBitsPerChannel = 8 Then
                                                    tiffSettings.Depth = Aspose.Pdf.Devices.ColorDepth.Format8bpp
                                                End If
                                            End If
                                            tiffSettings.Shape = 0
                                            tiffSettings.SkipBlankPages = False

                                            Dim device As New Aspose.Pdf.Devices.TiffDevice(rez, tiffSettings)
                                            Using strm As New IO.MemoryStream
                                                ' Renders the page range from _pageNumber to
                                                ' _pageNumber, meaning just that one page, into
                                                ' memory; every worker uses the same Doc instance.
                                                device.Process(Doc, onePage._pageNumber, onePage._pageNumber, strm)
                                                onePage._aByte = strm.ToArray
                                            End Using

                                        End Sub)

        End If
        ' Each page should have exactly one entry; otherwise the result is rejected.
        If pageCount <> toRet.Count Then Throw New Exception("Invalid page count from document.")

        Return toRet
    End Function

    ''' <summary>
    ''' Each page is rendered at 300 dpi with error-diffusion halftoning. Output is 1-bit grayscale
    ''' with Zip compression unless more than 1 bit is requested; in that case it is RGB with Jpeg
    ''' compression and the requested bits per channel.
    ''' </summary>
    Private Function ToTIFF_ParallelAbcPdf(docPathAndName As String, cpuCoresToUse As Integer, colorBitsPerChannel As Integer) As List(Of AbcDocEntry)

        Dim pageCount As Integer

        Dim toRet As New List(Of AbcDocEntry)

        ' The license must be installed before the Doc below is constructed.
        WebSupergoo.ABCpdf11.XSettings.InstallRedistributionLicense(abcLicense)

        Using theDoc As New WebSupergoo.ABCpdf11.Doc()

            theDoc.Read(docPathAndName)
            theDoc.Rendering.UseEmbeddedHalftone = False
            theDoc.Rendering.DotsPerInchX = 300
            theDoc.Rendering.DotsPerInchY = 300
            theDoc.Rendering.SaveQuality = 100
            theDoc.Rendering.DefaultHalftone = "errordiffusion"
            theDoc.Rendering.SaveCompression = WebSupergoo.ABCpdf11.XRendering.Compression.Zip
            theDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf11.XRendering.ColorSpaceType.Gray

            theDoc.Rendering.BitsPerChannel = 1
            If colorBitsPerChannel > 1 Then
                theDoc.Rendering.UseEmbeddedHalftone = True
                theDoc.Rendering.BitsPerChannel = colorBitsPerChannel
                theDoc.Rendering.SaveCompression = WebSupergoo.ABCpdf11.XRendering.Compression.Jpeg
                theDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf11.XRendering.ColorSpaceType.Rgb
            End If

            theDoc.Rendering.DrawAnnotations = True
            ' Sets the drawing rectangle to the crop box, so only the cropped area of the page is
            ' rendered.
            theDoc.Rect.String = theDoc.CropBox.String
            ' Turning append off makes each save write a new image rather than adding to an
            ' earlier one.
            theDoc.Rendering.SaveAppend = False
            pageCount = theDoc.PageCount
            ''START SPECIAL -- just do one page
            If pageCount < 1 Then Throw New Exception("Error: Zero pages in " & docPathAndName)
            ' A single page is rendered from the already-open document.
            If pageCount = 1 Then
                theDoc.PageNumber = 1
                Using strm As New IO.MemoryStream
                    ' The file name's .TIF extension selects the output format; the data itself
                    ' goes into the stream.
                    theDoc.Rendering.Save("DUMMY.TIF", strm)
                    If colorBitsPerChannel > 1 Then
                        toRet.Add(New AbcDocEntry(1, strm.ToArray, True))
                    Else
                        toRet.Add(New AbcDocEntry(1, strm.ToArray))
                    End If
                    theDoc.Clear()
                End Using
            End If
            ''END SPECIAL

            If pageCount > 1 Then
                ' In this engine every multi-page entry keeps False; page colour types are not
                ' inspected as they are in the Aspose path.
                Dim preserveColorOnPage As Boolean = False
                For i = 1 To theDoc.PageCount
                    toRet.Add(New AbcDocEntry(i, preserveColorOnPage))
                Next
                ' The first document is only needed for the page count; each worker opens the file
                ' itself.
                theDoc.Clear()

                Dim po As New ParallelOptions
                po.MaxDegreeOfParallelism = cpuCoresToUse
                Parallel.ForEach(toRet, po, Sub(onePage)
                                                ' Each worker reads the file into its own Doc, so no
                                                ' document state is shared between threads; this
                                                ' means the file is read once per page.
                                                Using theDoc2 As New WebSupergoo.ABCpdf11.Doc()
                                                    theDoc2.Read(docPathAndName)
                                                    theDoc2.Rendering.UseEmbeddedHalftone = False
                                                    theDoc2.Rendering.DotsPerInchX = 300
                                                    theDoc2.Rendering.DotsPerInchY = 300
                                                    theDoc2.Rendering.SaveQuality = 100
                                                    theDoc2.Rendering.DefaultHalftone = "errordiffusion"

                                                    theDoc2.Rendering.BitsPerChannel = 1
                                                    theDoc2.Rendering.SaveCompression = WebSupergoo.ABCpdf11.XRendering.Compression.Zip
                                                    theDoc2.Rendering.ColorSpace = WebSupergoo.ABCpdf11.XRendering.ColorSpaceType.Gray
                                                    If colorBitsPerChannel > 1 Then
                                                        theDoc2.Rendering.UseEmbeddedHalftone = True
                                                        theDoc2.Rendering.BitsPerChannel = colorBitsPerChannel
                                                        theDoc2.Rendering.SaveCompression = WebSupergoo.ABCpdf11.XRendering.Compression.Jpeg
                                                        theDoc2.Rendering.ColorSpace = WebSupergoo.ABCpdf11.XRendering.ColorSpaceType.Rgb
                                                    End If
                                                    theDoc2.Rendering.DrawAnnotations = True
                                                    ' The page is selected before CropBox is read, so
                                                    ' the rectangle matches the crop box of the page
                                                    ' being rendered.
                                                    theDoc2.PageNumber = onePage._pageNumber

                                                    theDoc2.Rect.String = theDoc2.CropBox.String
                                                    theDoc2.Rendering.SaveAppend = False

                                                    Using strm As New IO.MemoryStream
                                                        theDoc2.Rendering.Save("DUMMY.TIF", strm)
                                                        onePage._aByte = strm.ToArray
                                                    End Using
                                                    theDoc2.Clear()
                                                End Using
                                            End Sub)
            End If
        End Using
        ' A mismatch between pageCount and the number of entries means the result is rejected; a
        ' zero-page document has already thrown above.
        If pageCount <> toRet.Count Then Throw New Exception("Invalid page count from document.")


        Return toRet
    End Function
#End Region


End Class
