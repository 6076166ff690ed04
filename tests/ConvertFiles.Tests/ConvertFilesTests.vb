Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Threading
Imports PdfSharp.Pdf.IO

''' <summary>
''' Runs bDocuments.ConvertFiles as the service's Worker.DoWork calls it, with Profile set as
''' Worker.Load sets it from the shipped appsettings.json and CustomSelect.sql, against the SQL
''' stand-in. Each test starts on empty tables and its own share folder.
''' </summary>
Public Class ConvertFilesTests
    Implements IClassFixture(Of SqlStandIn)
    ''' <summary>
    ''' Shared by every test in this class through xUnit's class fixture, so the constructor must
    ''' empty the tables before each test.
    ''' </summary>
    Private ReadOnly _db As SqlStandIn
    ''' <summary>
    ''' Ends in "/" and is joined to DocumentPath by plain concatenation, so "10.pdf" becomes
    ''' "{_share}10.pdf".
    ''' </summary>
    Private ReadOnly _share As String
    ''' <summary>
    ''' Handed to the imaging helpers and to Profile._tempFolder, so their work folders sit under
    ''' the fixture folder.
    ''' </summary>
    Private ReadOnly _temp As String
    ''' <summary>
    ''' Filled by the WriteLogEntry handler in Convert, and searched by the last test for the
    ''' connection error text.
    ''' </summary>
    Private ReadOnly _log As New ConcurrentQueue(Of String)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test and puts back any
    ''' Profile field that an earlier test changed.
    ''' </summary>
    Public Sub New(db As SqlStandIn)
        _db = db
        ' The share (tblsetting ImageUNC) ends in "/": the bratador rule cuts the share text out of the
        ' joined path, and only then is the rest relative to it on this machine.
        _share = Directory.CreateDirectory(Path.Combine(db.Folder, Guid.NewGuid.ToString("N"))).FullName & "/"
        _temp = Path.Combine(db.Folder, "temp")
        ' Clearing the three tables and setting StoreDocumentsAsPdfA to false puts each test in
        ' TIFF mode on an empty queue. ImageUNC is replaced so that pages made in the pass land in
        ' this test's share.
        Exec("DELETE FROM tblDocument; DELETE FROM tblDocumentEndorsement; DELETE FROM tblCaseDocket; DELETE FROM tblsetting WHERE settingkey = 'ImageUNC'; UPDATE tblsetting SET settingvalue = 'false' WHERE settingkey = 'StoreDocumentsAsPdfA'; INSERT INTO tblsetting (settingkey, settingvalue) VALUES ('ImageUNC', @_share)", New With {_share})
        ' The in-error list is static, so without this an id left over from an earlier test would
        ' still be held out of the pass.
        ManageDocumentsInError.Reset()
        ImageHelper.InitializeNetStandard(_temp)
        PDFHelper.Initialize(Path.Combine(_temp, "PDF"))
        OCR.Initialize(Path.Combine(_temp, "OCR"))
        ' These Profile fields are Shared and outlive a test, so tests that change naming rules,
        ' OCR or the sleep setting rely on these lines to restore them.
        Profile._CPU_CoresToUse = Environment.ProcessorCount
        Profile._FileNamingRules = "standard"
        ' One bit per channel gives bilevel pages; the tests check only the TIFF header, not the
        ' colour.
        Profile._ColorBitsPerChannel = 1
        Profile._MarkCorruptFileWith_ErrCorrupt = True
        Profile._OCRTiff = False
        Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate = 0
        Profile._tempFolder = _temp
        ' The shipped select is read from the test folder. A test that overrides it keeps the
        ' {EXCLUDE} placeholder in its own text.
        Profile._CustomSelectStatementForQry = File.ReadAllText("CustomSelect.sql")
    End Sub

    ''' <summary>
    ''' Runs one conversion pass and returns ConvertFiles' result, which the tests treat as the
    ''' number of documents the pass worked on. connectionString lets one test aim the pass at an
    ''' unreachable server.
    ''' </summary>
    Private Function Convert(Optional deleteOriginal As Boolean = False, Optional connectionString As String = Nothing, Optional storeInDb As Boolean = False) As Integer
        Dim b As New bDocuments
        AddHandler b.WriteLogEntry, Sub(type, category, message) _log.Enqueue(category & " " & message)
        Return b.ConvertFiles(If(connectionString, _db.ConnectionString), storeInDb, deleteOriginal, False, Path.Combine(_temp, "debug"), _temp, "test")
    End Function

    Private Sub Exec(sql As String, Optional params As Object = Nothing)
        Using c As New SqlConnection(_db.ConnectionString)
            c.Execute(sql, params)
        End Using
    End Sub

    ''' <summary>
    ''' ToList runs the query before the connection is disposed; returning a lazy sequence would
    ''' read from a closed connection.
    ''' </summary>
    Private Function Values(Of T)(sql As String, Optional params As Object = Nothing) As List(Of T)
        Using c As New SqlConnection(_db.ConnectionString)
            Return c.Query(Of T)(sql, params).ToList
        End Using
    End Function

    ''' <summary>"SourceTableID|DocumentPath|DocumentExtension|PageSequence" of a record's rows, backed up ones included.</summary>
    Private Function Rows(sourceId As Integer) As List(Of String)
        ' ABS also lists backed-up rows, whose SourceTableID is negated. Ordering by PageSequence
        ' then DocumentID puts a backed-up row before a new page with the same number, for example
        ' "-10|10.pdf|*pdf|2" before "10|...-2.tif|tif|2".
        Return Values(Of String)("SELECT CAST(SourceTableID AS nvarchar(10)) + '|' + DocumentPath + '|' + DocumentExtension + '|' + CAST(PageSequence AS nvarchar(10)) FROM tblDocument WHERE ABS(SourceTableID) = @sourceId ORDER BY PageSequence, DocumentID", New With {sourceId})
    End Function

    Private Function AddRow(sourceId As Integer, file As String, ext As String, Optional page As Integer = 1, Optional originalExt As String = "") As Integer
        ' SELECT @@IDENTITY returns the new DocumentID, and Single fails the test if the insert
        ' gives anything other than one value.
        Return Values(Of Integer)("INSERT INTO tblDocument (SourceTableName, SourceTableID, DocumentShare, DocumentPath, DocumentExtension, DocumentSequence, PageSequence, OriginalDocumentShare, OriginalDocumentPath, OriginalDocumentExtension) VALUES ('tblCaseDocket', @sourceId, @_share, @file, @ext, 1, @page, '', '', @originalExt); SELECT @@IDENTITY", New With {sourceId, _share, file, ext, page, originalExt}).Single
    End Function

    ''' <summary>Writes one page per text with Ghostscript: a PDF (pdfwrite) or a TIFF (tiffg4, 100 dpi A4).</summary>
    Private Function Gs(file As String, device As String, ParamArray texts() As String) As String
        ' Each text becomes one PostScript page of 40-point Helvetica at (72, 600) followed by
        ' showpage. The text sits inside a PostScript string literal, so an unbalanced parenthesis
        ' in it would break the program.
        Dim ps As String = String.Concat(texts.Select(Function(t) $"/Helvetica findfont 40 scalefont setfont 72 600 moveto ({t}) show showpage "))
        ' WaitForExit makes sure the file is complete before the caller inserts its row.
        Using p As Process = Process.Start("gs", $"-q -dBATCH -dNOPAUSE -sDEVICE={device} -sPAPERSIZE=a4 -r100 -o ""{_share}{file}"" -c ""{ps}""")
            p.WaitForExit()
        End Using
        ' Returns the name relative to the share, so a Gs call can sit directly inside AddRow.
        Return file
    End Function

    ''' <summary>
    ''' An A4 page is 842 points tall, so "842,842" means two A4 pages whose height is unchanged.
    ''' </summary>
    Private Function PageHeights(file As String) As String
        Using doc = PdfReader.Open(_share & file, PdfDocumentOpenMode.Import)
            Return String.Join(",", doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage).Select(Function(p) Math.Round(p.Height.Point)))
        End Using
    End Function

    <Fact>
    Public Sub TiffModeSplitsPdfIntoNumberedPagesAndBacksUpTheSource()
        ' DocumentCount starts at 5 so that the later assertion shows the pass rewrote it.
        Exec("INSERT INTO tblCaseDocket (CaseDocketID, DocumentCount) VALUES (10, 5)")
        AddRow(10, "before.tif", "tif", 1)
        Dim pdf As Integer = AddRow(10, Gs("10.pdf", "pdfwrite", "One", "Two"), "pdf", 2)
        AddRow(10, "after.tif", "tif", 3)
        ' Only the PDF counts as work; the TIFF rows around it are not picked up in TIFF mode.
        Assert.Equal(1, Convert(deleteOriginal:=True))

        ' The PDF's two pages take its place as pages 2 and 3 and the page after it moves to 4.
        Dim made = Values(Of Integer)("SELECT DocumentID FROM tblDocument WHERE SourceTableID = 10 AND DocumentID > @pdf AND DocumentPath LIKE 'tblCaseDocket%' ORDER BY PageSequence", New With {pdf})
        ' The PDF row is kept as a backup with its id negated and "*" before its extension. New
        ' pages are named "{DocumentID}-{page}.tif" under tblCaseDocket/10.
        Assert.Equal({"10|before.tif|tif|1", "-10|10.pdf|*pdf|2", $"10|tblCaseDocket/10/{made(0)}-2.tif|tif|2", $"10|tblCaseDocket/10/{made(1)}-3.tif|tif|3", "10|after.tif|tif|4"}, Rows(10))
        For Each page In {$"{made(0)}-2", $"{made(1)}-3"}
            ' "II*" is the start of a little-endian TIFF header: "II" followed by 42, which is the
            ' byte of "*".
            Assert.Equal("II*", Text.Encoding.ASCII.GetString(File.ReadAllBytes($"{_share}tblCaseDocket/10/{page}.tif"), 0, 3))
        Next
        ' With deleteOriginal the source PDF file is removed from the share.
        Assert.False(File.Exists(_share & "10.pdf"))
        Assert.Equal(0, Values(Of Integer)("SELECT DocumentCount FROM tblCaseDocket").Single)
        ' The backed-up row's "*pdf" extension no longer matches the select, so a second pass
        ' finds nothing.
        Assert.Equal(0, Convert())
    End Sub

    <Fact>
    Public Sub TiffModeConvertsSeveralPdfsSideBySide()
        ' Records 61 to 63 hold two-page PDFs, converted on all cores in one pass; each page's save
        ' takes a second, so the conversions overlap.
        For source As Integer = 61 To 63
            AddRow(source, Gs($"{source}.pdf", "pdfwrite", "One", "Two"), "pdf")
        Next
        ' Every database update now sleeps one second, so on more than one core the three
        ' conversions are expected to overlap.
        Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate = 1
        Assert.Equal(3, Convert())
        For source As Integer = 61 To 63
            Dim rowsNow = Rows(source).Select(Function(r) r.Split("|"c)).ToList
            ' Only the id, extension and page fields are compared, because the paths carry ids
            ' generated during the pass.
            Assert.Equal({$"-{source}|*pdf|1", $"{source}|tif|1", $"{source}|tif|2"}, rowsNow.Select(Function(f) $"{f(0)}|{f(2)}|{f(3)}"))
            ' Every page row after the backup must point at a file that exists on the share.
            Assert.All(rowsNow.Skip(1), Sub(f) Assert.True(File.Exists(_share & f(1))))
        Next
    End Sub

    <Fact>
    Public Sub TiffModeStoresPagesInTheDatabase()
        Dim pdf As Integer = AddRow(70, Gs("70.pdf", "pdfwrite", "One", "Two"), "pdf")
        ' With storeInDb the TIFF bytes go into the DocumentImage column, not only to files.
        Assert.Equal(1, Convert(deleteOriginal:=True, storeInDb:=True))
        ' Each page's TIFF is in its record, and the PDF's record and file are gone.
        Assert.False(File.Exists(_share & "70.pdf"))
        Dim images = Values(Of Byte())("SELECT DocumentImage FROM tblDocument WHERE SourceTableID = 70 ORDER BY PageSequence")
        Assert.Equal(2, images.Count)
        Assert.All(images, Sub(b) Assert.Equal("II*", Text.Encoding.ASCII.GetString(b, 0, 3)))
        ' Here the PDF's own row is deleted, unlike the backup kept in file mode.
        Assert.Empty(Values(Of Integer)("SELECT DocumentID FROM tblDocument WHERE DocumentID = @pdf", New With {pdf}))
    End Sub

    <Fact>
    Public Sub TiffModeKeepsTheSourceWhenAPageIsNotSaved()
        ' The second page's record can't be written, so the PDF is neither backed up nor deleted.
        Using c As New Microsoft.Data.Sqlite.SqliteConnection($"Data Source={Path.Combine(_db.Folder, "db.sqlite")}")
            ' RAISE(IGNORE) makes SQLite skip the update that writes page 2's TIFF row, without
            ' raising an error. The database behind the connection string is this SQLite file.
            c.Execute("CREATE TRIGGER page_two_fails BEFORE UPDATE ON tblDocument WHEN NEW.PageSequence = 2 AND NEW.DocumentExtension = 'tif' BEGIN SELECT RAISE(IGNORE); END")
            AddRow(80, Gs("80.pdf", "pdfwrite", "One", "Two"), "pdf")
            ' The result is not checked; only the state of the source afterwards matters.
            Convert(deleteOriginal:=True)
            ' Dropped inside the Using, because the constructor does not remove triggers and later
            ' tests share this database.
            c.Execute("DROP TRIGGER page_two_fails")
        End Using
        Assert.True(File.Exists(_share & "80.pdf"))
        ' The PDF row is unchanged: its id is still positive and its extension is still pdf.
        Assert.Equal("80|80.pdf|pdf|1", Rows(80)(0))
    End Sub

    <Fact>
    Public Sub NameClashFollowsFileNamingRules()
        ' Standard: the page takes the next id and its name; the PDF row is the one backed up.
        AddRow(11, Gs("11.pdf", "pdfwrite", "One"), "pdf")
        ' If WhatIsNextDocumentID returns 7, reserved is 8, the file 8-1.tif is made beforehand,
        ' and the page is expected to be named 9-1.tif.
        Dim reserved As Integer = New Data.dDocuments(_db.ConnectionString).WhatIsNextDocumentID + 1
        Directory.CreateDirectory(_share & "tblCaseDocket/11")
        File.WriteAllText($"{_share}tblCaseDocket/11/{reserved}-1.tif", "taken")
        Assert.Equal(1, Convert())
        Assert.Equal({"-11|11.pdf|*pdf|1", $"11|tblCaseDocket/11/{reserved + 1}-1.tif|tif|1"}, Rows(11))
        ' Nothing is left for this record, which proves that the clash did not leave a row queued.
        Assert.Equal(0, Convert())

        ' bratador: the page keeps its id and the number before the name's '-' is counted on.
        Profile._FileNamingRules = "bratador"
        ' This case runs with the naming rule switched away from "standard"; the constructor
        ' restores it for the next test.
        AddRow(12, Gs("12.pdf", "pdfwrite", "One"), "pdf")
        reserved = New Data.dDocuments(_db.ConnectionString).WhatIsNextDocumentID + 1
        Dim taken As String = $"tblCaseDocket/12/{reserved}-1.tif"
        Directory.CreateDirectory(_share & "tblCaseDocket/12")
        File.WriteAllText(_share & taken, "taken")
        Assert.Equal(1, Convert())
        Dim renamed As String = $"tblCaseDocket/12/{reserved + 1}-1.tif"
        Assert.Equal({"-12|12.pdf|*pdf|1", $"12|{renamed}|tif|1"}, Rows(12))
        ' Under this rule the row keeps the reserved id while its file name counts on to reserved
        ' + 1.
        Assert.Equal(reserved, Values(Of Integer)("SELECT DocumentID FROM tblDocument WHERE SourceTableID = 12").Single)
        Assert.Equal("II*", Text.Encoding.ASCII.GetString(File.ReadAllBytes(_share & renamed), 0, 3))
        ' The file that was already there is not overwritten.
        Assert.Equal("taken", File.ReadAllText(_share & taken))
    End Sub

    <Fact>
    Public Sub PdfModeWritesPdfAThenOcrCopy()
        ' Switching this setting to true puts the pass in PDF mode, so PDFs stay PDFs.
        Exec("UPDATE tblsetting SET settingvalue = 'true' WHERE settingkey = 'StoreDocumentsAsPdfA'")
        Profile._OCRTiff = True
        Dim id As Integer = AddRow(20, Gs("20.pdf", "pdfwrite", "Order of the court", "Second page"), "pdf")
        Assert.Equal(1, Convert())
        ' Expected results: the path moves to the OCR copy, the extension is written as upper-case
        ' PDF, the conformance is PDFA, OCRed is 1 and PageCount is 2.
        Assert.Equal("20_ocr.pdf|PDF|PDFA|1|2", Values(Of String)("SELECT DocumentPath + '|' + DocumentExtension + '|' + Conformance + '|' + CAST(OCRed AS nvarchar(5)) + '|' + CAST(PageCount AS nvarchar(5)) FROM tblDocument WHERE DocumentID = @id", New With {id}).Single)
        ' The PDF-A copy is searched as raw text for its XMP conformance marker.
        Assert.Contains("pdfaid:part", File.ReadAllText(_share & "20_a.pdf"))
        ' The OCR copy is expected to carry a font named GlyphLessFont, the mark the test uses for
        ' an added text layer.
        Assert.Contains("GlyphLessFont", File.ReadAllText(_share & "20_ocr.pdf"))
        ' OCR must not change the page size: both pages stay 842 points tall.
        Assert.Equal("842,842", PageHeights("20_ocr.pdf"))
        ' Once converted the record is left alone.
        Convert()
        ' A second conversion would have turned 20_ocr.pdf into 20_ocr_a.pdf, so the absence of
        ' that file shows the record was skipped.
        Assert.False(File.Exists(_share & "20_ocr_a.pdf"))
    End Sub

    <Fact>
    Public Sub PdfModeJoinsTiffPagesIntoOnePdfWithEndorsements()
        Exec("UPDATE tblsetting SET settingvalue = 'true' WHERE settingkey = 'StoreDocumentsAsPdfA'; INSERT INTO tblCaseDocket (CaseDocketID, DocumentCount) VALUES (30, 2)")
        ' A site's own select that also queues TIFF pages.
        Profile._CustomSelectStatementForQry = "SELECT * FROM tblDocument WHERE SourceTableID > 0 AND DocumentExtension IN ('pdf', 'tif') {EXCLUDE} ORDER BY DocumentID"
        ' OCR is on so that the joined PDF gets a text layer as well.
        Profile._OCRTiff = True
        ' tiffg4 writes a one-page Group 4 TIFF, and the row records "tif" as its original
        ' extension.
        Dim first As Integer = AddRow(30, Gs("p1.tif", "tiffg4", "Page one"), "tif", 1, "tif")
        Dim second As Integer = AddRow(30, Gs("p2.tif", "tiffg4", "Page two"), "tif", 2, "tif")
        ' The endorsement belongs to the second TIFF row, which the join will fold into the first
        ' row's PDF.
        Exec("INSERT INTO tblDocumentEndorsement (DocumentID, EndorsementText, YLoc, FontSize, AddWhiteSpace, PageSideToApplyAnnotation, SequenceNumber) VALUES (@second, 'FILED', 10, 24, 1, 'Top', 1)", New With {second})
        ' The two TIFF rows of one record count as a single piece of work.
        Assert.Equal(1, Convert(deleteOriginal:=True))

        ' The first row becomes the joined PDF. The second is backed up with its id negated but
        ' keeps "tif" without a "*".
        Assert.Equal({"30|p1.pdf|PDF|1", "-30|p2.tif|tif|2"}, Rows(30))
        Assert.Equal("PDFA|1|2|ORIGINALp1.pdf|PDF", Values(Of String)("SELECT Conformance + '|' + CAST(OCRed AS nvarchar(5)) + '|' + CAST(PageCount AS nvarchar(5)) + '|' + OriginalDocumentPath + '|' + OriginalDocumentExtension FROM tblDocument WHERE DocumentID = @first", New With {first}).Single)
        ' The endorsement moves to the surviving row and now names page 2 of the joined PDF.
        Assert.Equal($"{first}|2", Values(Of String)("SELECT CAST(DocumentID AS nvarchar(10)) + '|' + CAST(Page AS nvarchar(5)) FROM tblDocumentEndorsement").Single)
        ' DocumentCount drops from 2 to 1 because two rows became one.
        Assert.Equal(1, Values(Of Integer)("SELECT DocumentCount FROM tblCaseDocket").Single)
        ' The page's earlier band is taken off before the stamp adds it again, so it keeps its height.
        Assert.Equal("842,842", PageHeights("p1.pdf"))
        ' The OCR text layer is in the main PDF.
        Assert.Contains("GlyphLessFont", File.ReadAllText(_share & "p1.pdf"))
        ' The copy recorded as the original keeps A4 heights too.
        Assert.Equal("842,842", PageHeights("ORIGINALp1.pdf"))
        ' deleteOriginal removes both source TIFFs.
        Assert.False(File.Exists(_share & "p1.tif") OrElse File.Exists(_share & "p2.tif"))
    End Sub

    <Fact>
    Public Sub WordFileBecomesPdfAndIsConvertedOnTheNextPass()
        ' A Word file saved under the docf extension, which the conversion still treats as Word.
        Dim docx As String = _share & "40.docf"
        SqlStandIn.WriteWordFile(docx)
        AddRow(40, "40.docf", "docf", 1)
        AddRow(40, Gs("40-2.pdf", "pdfwrite", "Two"), "pdf", 2)

        ' Only the record's lowest extension goes each pass: docf before pdf, then by id.
        Assert.Equal(1, Convert())
        ' The first pass only turns the Word file into 40.pdf and repoints its row; the existing
        ' PDF on page 2 waits.
        Assert.Equal({"40|40.pdf|pdf|1", "40|40-2.pdf|pdf|2"}, Rows(40))
        Assert.Equal(1, PDFHelper.GetPageCount(File.ReadAllBytes(_share & "40.pdf")))
        ' The second pass splits page 1's PDF into TIFFs.
        Assert.Equal(1, Convert())
        ' The path field is dropped because it carries generated ids.
        Dim withoutPaths = Function() Rows(40).Select(Function(r) r.Split("|"c)).Select(Function(f) $"{f(0)}|{f(2)}|{f(3)}")
        Assert.Equal({"-40|*pdf|1", "40|tif|1", "40|pdf|2"}, withoutPaths())
        Assert.Equal(1, Convert())
        ' The third pass handles page 2's PDF.
        Assert.Equal({"-40|*pdf|1", "40|tif|1", "-40|*pdf|2", "40|tif|2"}, withoutPaths())
        Assert.Equal(0, Convert())
    End Sub

    <Fact>
    Public Sub ErrorsAreMarkedOrWaitOnTheInErrorList()
        ' The row names a file that was never written.
        Dim missing As Integer = AddRow(50, "gone.pdf", "pdf")
        ' An 8-byte file, too small to be an image, which the test expects to be marked ERR_0_Len.
        File.WriteAllText(_share & "tiny.pdf", "%PDF-1.4")
        Dim tiny As Integer = AddRow(51, "tiny.pdf", "pdf")
        ' A PDF header followed by junk is expected to be marked ERR_Corrupt, because
        ' _MarkCorruptFileWith_ErrCorrupt is on.
        File.WriteAllText(_share & "corrupt.pdf", "%PDF-1.4" & New String("x"c, 100))
        Dim corrupt As Integer = AddRow(52, "corrupt.pdf", "pdf")
        Dim held As Integer = AddRow(53, Gs("held.pdf", "pdfwrite", "Held"), "pdf")
        ' tail -f keeps held.pdf open, so the pass finds the file locked.
        Using holder As Process = Process.Start(New ProcessStartInfo("tail", $"-f ""{_share}held.pdf""") With {.RedirectStandardOutput = True})
            Try
                ' Waits up to five seconds for the lock to show, so the pass does not run before
                ' tail has opened the file.
                SpinWait.SpinUntil(Function() FENRIZA.FileUtil.WhoIsLocking(_share & "held.pdf").Count > 0, 5000)
                ' All four rows count as worked even though none is converted.
                Assert.Equal(4, Convert())
            Finally
                ' Killing tail and waiting for it to exit frees the file before the passes that
                ' follow.
                holder.Kill()
                holder.WaitForExit()
            End Try
        End Using
        ' The locked row keeps "pdf", while the other three get error extensions.
        Assert.Equal("ERR_NotFound|ERR_0_Len|ERR_Corrupt|pdf", String.Join("|", Values(Of String)("SELECT DocumentExtension FROM tblDocument ORDER BY DocumentID")))
        Assert.Equal({missing, tiny, corrupt, held}, ManageDocumentsInError.InErrorIds.Order)

        ' The held file, free now, is left out while it is on the in-error list, which empties once a pass finds no work.
        Assert.Equal(0, Convert())
        ' The earlier empty pass cleared the in-error list, so this pass picks up the freed
        ' held.pdf.
        Assert.Equal(1, Convert())
        Assert.Equal("-53|held.pdf|*pdf|1", Rows(53)(0))

        ' A database that can't be reached is logged and the pass reports no work.
        Assert.Equal(0, Convert(connectionString:="Server=127.0.0.1,1;Database=x;User Id=sa;Password=sa;Encrypt=false;Connect Timeout=3"))
        ' The failure to connect shows only in the log, not as an exception.
        Assert.Contains(_log, Function(l) l.Contains("Connection Error or Cannot Get Documents"))
    End Sub
End Class
