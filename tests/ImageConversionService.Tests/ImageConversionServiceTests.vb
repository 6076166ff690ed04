Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' Exercises the data layer, the bDocuments helpers, cDocument, the in-error list, TaskQueue and
''' the Word conversion directly. The tables are never cleared here, so each test filters by the ids
''' it creates.
''' </summary>
Public Class ImageConversionServiceTests
    Implements IClassFixture(Of SqlStandIn)
    Private ReadOnly _db As SqlStandIn
    ''' <summary>
    ''' One data-access object shared by the tests of this instance, aimed at the fixture database.
    ''' </summary>
    Private ReadOnly _data As dDocuments

    Public Sub New(db As SqlStandIn)
        _db = db
        _data = New dDocuments(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' The fixture folder is the share; the Original columns are left to their defaults.
    ''' </summary>
    Private Function AddRow(sourceId As Integer, path As String, ext As String, Optional page As Integer = 1) As Integer
        Using c As New SqlConnection(_db.ConnectionString)
            Return c.Query(Of Integer)("INSERT INTO tblDocument (SourceTableName, SourceTableID, DocumentShare, DocumentPath, DocumentExtension, DocumentSequence, PageSequence) VALUES ('tblCaseDocket', @sourceId, @share, @path, @ext, 1, @page); Select @@IDENTITY", New With {sourceId, .share = _db.Folder, path, ext, page}).First
        End Using
    End Function

    ''' <summary>
    ''' QueryFirst throws when no row comes back, so a missing row fails the test.
    ''' </summary>
    Private Function Value(Of T)(sql As String, Optional params As Object = Nothing) As T
        Using c As New SqlConnection(_db.ConnectionString)
            Return c.QueryFirst(Of T)(sql, params)
        End Using
    End Function

    <Fact>
    Public Sub DataAccessReadsAndWritesDocumentRows()
        ' The assertion shows that WhatIsNextDocumentID, read after GetNextDocumentID, returns the
        ' same reserved id.
        Dim reserved As Integer = _data.GetNextDocumentID()
        Assert.Equal(reserved, _data.WhatIsNextDocumentID())
        Dim page As New cDocument With {.DocumentID = reserved, .SourceTableName = "tblCaseDocket", .SourceTableID = 10, .DocumentShare = " \\srv\img\\ ", .DocumentPath = "\\dir\a.tif", .DocumentExtension = "tif", .CreateDate = Now, .ModifyDate = Now}
        Assert.True(_data.SaveImage(page))
        ' Expected effect of SaveImage: the spaces are trimmed, the share's doubled trailing
        ' backslash becomes one, and the path's leading backslashes are removed.
        Assert.Equal("\\srv\img\|dir\a.tif", Value(Of String)("select DocumentShare + '|' + DocumentPath from tblDocument where DocumentID = @reserved", New With {reserved}))
        page.DocumentID = -1
        ' Saving with DocumentID -1 is expected to report failure.
        Assert.False(_data.SaveImage(page))

        Dim pdf As Integer = AddRow(10, "case\10.pdf", "pdf")
        Dim found = _data.GetDocuments().Single(Function(d) d.DocumentID = pdf)
        Assert.Equal(_db.Folder & "|case\10.pdf|10", $"{found.DocumentShare}|{found.DocumentPath}|{found.SourceTableID}")
        ' The default select leaves out the reserved TIFF row.
        Assert.DoesNotContain(_data.GetDocuments(), Function(d) d.DocumentID = reserved)
        Profile._CustomSelectStatementForQry = "SELECT DocumentID, SourceTableID, DocumentPath FROM tblDocument WHERE DocumentExtension = 'pdf' {EXCLUDE} ORDER BY DocumentID"
        Try
            Assert.Contains(_data.GetDocuments(New List(Of Integer)), Function(d) d.DocumentID = pdf)
            ' Ids in the list fill {EXCLUDE}, so the pdf row drops out; an empty list leaves it
            ' in.
            Assert.DoesNotContain(_data.GetDocuments(New List(Of Integer) From {pdf, reserved}), Function(d) d.DocumentID = pdf)
        Finally
            ' Cleared in Finally so that a failed assertion does not leak the custom select into
            ' later tests.
            Profile._CustomSelectStatementForQry = String.Empty
        End Try

        Assert.Equal("", _data.ChangeImageInformation(pdf, "case\10_a.pdf", "pdf", "PDFA", True, 3, "2"))
        ' The arguments "PDFA", True, 3 and "2" land in Conformance, OCRed, PageCount and
        ' HiddenPages.
        Assert.Equal("case\10_a.pdf|PDFA|True|3|2", String.Join("|", Value(Of String)("select DocumentPath from tblDocument where DocumentID = @pdf", New With {pdf}), Value(Of String)("select Conformance from tblDocument where DocumentID = @pdf", New With {pdf}), Value(Of Boolean)("select OCRed from tblDocument where DocumentID = @pdf", New With {pdf}), Value(Of Integer)("select PageCount from tblDocument where DocumentID = @pdf", New With {pdf}), Value(Of String)("select HiddenPages from tblDocument where DocumentID = @pdf", New With {pdf})))
        Assert.Equal("", _data.ChangeOriginalImageInformation(pdf, "\\orig", "case\10.tif", "tif"))
        Assert.Equal("\\orig|case\10.tif", Value(Of String)("select OriginalDocumentShare + '|' + OriginalDocumentPath from tblDocument where DocumentID = @pdf", New With {pdf}))
        Assert.Equal("", _data.ChangeDocumentExtension(pdf, "ERR_Corrupt"))
        Assert.Equal("Failed to update DocumentID 999999", _data.ChangeImageInformation(999999, "x.pdf", "pdf"))
        Assert.Equal("Failed to update DocumentID 999999", _data.ChangeOriginalImageInformation(999999, "", "x.pdf", "pdf"))
        ' A missing id gives an error text instead of an exception, each method with its own
        ' wording.
        Assert.Equal("The document may have already been converted another process. 999999", _data.ChangeDocumentExtension(999999, "pdf"))

        Assert.True(_data.BackupImage(pdf, 10, "pdf"))
        ' A backup negates SourceTableID and puts "*" before the extension.
        Assert.Equal("-10|*pdf", Value(Of String)("select cast(SourceTableID as nvarchar(10)) + '|' + DocumentExtension from tblDocument where DocumentID = @pdf", New With {pdf}))
        Assert.True(_data.DeleteImage(reserved))
        ' A second delete of the same id reports false.
        Assert.False(_data.DeleteImage(reserved))
    End Sub

    <Fact>
    Public Sub DataAccessHandlesPagesEndorsementsAndNaming()
        Using c As New SqlConnection(_db.ConnectionString)
            ' The citation row for case 20 is expected to make IsCitation true for its documents.
            ' ImageUNC is needed later by ModifyFileOutputPath.
            c.Execute("insert into tblcitation (casedocketid) values (20); insert into tblCaseDocket (CaseDocketID, DocumentCount) values (20, 0); insert into tblsetting (settingkey, settingvalue) values ('ImageUNC', @Folder)", New With {_db.Folder})
        End Using
        Dim pdf As Integer = AddRow(20, "20.pdf", "pdf", 2)
        Dim tif1 As Integer = AddRow(20, "20-2.tif", "tif", 2)
        Dim tif2 As Integer = AddRow(20, "20-3.tif", "tif", 3)
        Dim other As Integer = AddRow(21, "21.tif", "tif")
        Assert.All(_data.GetOtherPageDocuments(20, "tblCaseDocket"), Sub(d) Assert.True(d.IsCitation))
        Assert.False(_data.GetOtherPageDocuments(21, "tblCaseDocket").Single.IsCitation)
        Assert.Equal(2, _data.HowManyTifFilesExist(20, "tblCaseDocket"))
        ' With TIFF rows on pages 2 and 3, the next page number is expected to be 3.
        Assert.Equal(3, _data.GetNextPageNumber(20, "tblCaseDocket"))

        ' The PDF on page 2 becomes two TIFFs, so the TIFFs on pages 2 and 3 move to 4 and 5.
        _data.ResequencePageNumbers(2, New cDocument With {.SourceTableID = 20, .SourceTableName = "tblCaseDocket", .DocumentSequence = 1, .PageSequence = 2})
        ' Ordering by DocumentID lines the page numbers up as tif1, then tif2.
        Assert.Equal("4,5", String.Join(",", From d In _data.GetOtherPageDocuments(20, "tblCaseDocket") Where d.DocumentExtension = "tif" Order By d.DocumentID Select d.PageSequence))
        ' Run again on TIFFs one page too high, they come back to 4 and 5.
        _data.UpdatetblDocumentPageSequence(tif1, 5)
        _data.UpdatetblDocumentPageSequence(tif2, 6)
        ' The same call as before gives the same result, so the new numbers come from the PDF's
        ' page and count, not from the TIFFs' current numbers.
        _data.ResequencePageNumbers(2, New cDocument With {.SourceTableID = 20, .SourceTableName = "tblCaseDocket", .DocumentSequence = 1, .PageSequence = 2})
        Assert.Equal("4,5", String.Join(",", From d In _data.GetOtherPageDocuments(20, "tblCaseDocket") Where d.DocumentExtension = "tif" Order By d.DocumentID Select d.PageSequence))

        Using c As New SqlConnection(_db.ConnectionString)
            c.Execute("insert into tblDocumentEndorsement (DocumentID, EndorsementText, Page, AddWhiteSpace, SequenceNumber) values (@tif1, 'FILED', 1, 1, 1)", New With {tif1})
        End Using
        Dim endorsements = _data.GetDocumentEndorsements(New List(Of Integer) From {tif1, tif2})
        ' AddWhiteSpace stored as 1 reads back as True.
        Assert.Equal("FILED|True", $"{endorsements.Single.EndorsementText}|{endorsements.Single.AddWhiteSpace}")
        endorsements.Single.DocumentID = pdf
        endorsements.Single.Page = 2
        Assert.Equal("", _data.UpdateDocumentEndorsementPages(endorsements))
        ' The endorsement now belongs to the pdf row at page 2.
        Assert.Equal(2, _data.GetDocumentEndorsements(New List(Of Integer) From {pdf}).Single.Page)

        Assert.Equal("", _data.DeleteOtherPageDocuments(20, "tblCaseDocket", pdf))
        Assert.Equal(pdf, _data.GetOtherPageDocuments(20, "tblCaseDocket").Single.DocumentID)
        ' The other pages are not removed but kept under the negated id: two rows are found at
        ' -20.
        Assert.Equal(2, _data.GetOtherPageDocuments(-20, "tblCaseDocket").Count)
        _data.UpdatetblCaseDocketPageCount(20, "tblcasedocket", 5)
        ' The table name matches regardless of case, and another table name leaves the count
        ' alone.
        _data.UpdatetblCaseDocketPageCount(20, "tblOther", 9)
        Assert.Equal(5, Value(Of Integer)("select DocumentCount from tblCaseDocket where CaseDocketID = 20"))
        Assert.False(_data.GetStoreAsPDF())

        Dim source = _data.GetOtherPageDocuments(21, "tblCaseDocket").Single
        Dim share1 As String = Nothing, path1 As String = Nothing, share2 As String = Nothing, path2 As String = Nothing
        ' Pages 1 and 2 of the same source must get a share and path that are not empty and differ
        ' from each other.
        _data.ModifyFileOutputPath(Profile._UseStoreProcedureForName, other, source, 1, share1, path1)
        _data.ModifyFileOutputPath(Profile._UseStoreProcedureForName, other, source, 2, share2, path2)
        Assert.False(String.IsNullOrWhiteSpace(share1 & path1))
        Assert.NotEqual(path1, path2)
        Using c As New SqlConnection(_db.ConnectionString)
            ' Without ImageUNC the SetImagePath procedure returns nothing.
            c.Execute("delete from tblsetting where settingkey = 'ImageUNC'")
        End Using
        Assert.StartsWith("Error: Failed to get information back from SetImagePath", Assert.ThrowsAny(Of Exception)(Sub() _data.ModifyFileOutputPath("SetImagePath", other, source, 1, share1, path1)).Message)
        ' When that happens the row is marked by appending "_SP_No_Return_Error" to its extension.
        Assert.Equal("tif_SP_No_Return_Error", Value(Of String)("select DocumentExtension from tblDocument where DocumentID = @other", New With {other}))
    End Sub

    <Fact>
    Public Sub CanLockFileFileSizeOnDiskAndReplaceExtension()
        Dim b As New bDocuments
        Dim file As String = Path.Combine(_db.Folder, "locked.pdf")
        ' New Byte(99) holds 100 bytes, which is large enough.
        IO.File.WriteAllBytes(file, New Byte(99) {})
        ' A free file gives an empty result; id 0 names no row.
        Assert.Equal("", b.CanLockFile(file, 0, _db.ConnectionString))
        Assert.Equal("", b.FileSizeOnDisk(file))
        Using holder As Process = Process.Start(New ProcessStartInfo("tail", $"-f ""{file}""") With {.RedirectStandardOutput = True})
            Try
                SpinWait.SpinUntil(Function() FENRIZA.FileUtil.WhoIsLocking(file).Count > 0, 5000)
                Assert.Equal($"Document {file} locked by other process.", b.CanLockFile(file, 0, _db.ConnectionString))
            Finally
                ' Kill only; the file is overwritten later, after tail has had time to exit.
                holder.Kill()
            End Try
        End Using
        Dim missing As Integer = AddRow(30, "gone.pdf", "pdf")
        Assert.Contains("gone.pdf", b.CanLockFile(Path.Combine(_db.Folder, "gone.pdf"), missing, _db.ConnectionString))
        ' A missing file also marks its row ERR_NotFound.
        Assert.Equal("ERR_NotFound", Value(Of String)("select DocumentExtension from tblDocument where DocumentID = @missing", New With {missing}))
        Assert.Contains("gone.pdf", b.FileSizeOnDisk(Path.Combine(_db.Folder, "gone.pdf")))
        ' New Byte(48) holds 49 bytes, which is expected to count as too small where 100 passed.
        IO.File.WriteAllBytes(file, New Byte(48) {})
        Assert.Equal(file & " is too small to be a image file.", b.FileSizeOnDisk(file))
        Assert.Equal("share\case\1.pdf", CStr(bDocuments.ReplaceExtension("share\case\1.docf", ".pdf")))
        ' A name with no extension gets ".pdf", not the "_a.pdf" that was passed in.
        Assert.Equal("scan.pdf", CStr(bDocuments.ReplaceExtension("scan", "_a.pdf")))
    End Sub

    <Fact>
    Public Sub DocumentPathsJsonCopyAndBytes()
        Dim d As New cDocument With {.DocumentID = 4, .DocumentShare = _db.Folder & "\\", .DocumentPath = "\page.tif", .OriginalDocumentShare = _db.Folder, .OriginalDocumentPath = "\\orig.tif", .DocumentExtension = "tif", .LockedMessage = "held", .DocumentImage = {1, 2}}
        ' One separator joins share and path, however many were doubled on either side.
        Assert.Equal(Path.Combine(_db.Folder, "page.tif"), d.DocumentFullPath)
        Assert.Equal(Path.Combine(_db.Folder, "orig.tif"), d.OriginalDocumentFullPath)
        Dim json As String = d.Serialize()
        Assert.Contains("""DocumentPath"":""\\page.tif""", json)
        Assert.DoesNotContain("DocumentImage", json)
        Assert.DoesNotContain("LockedMessage", json)
        ' The image bytes, LockedMessage and computed full paths are left out of the JSON.
        Assert.DoesNotContain("FullPath", json)

        Dim copy As New cDocument
        d.CopyTo(copy)
        ' CopyTo carries every serialized field and also LockedMessage.
        Assert.Equal(d.Serialize() & "held", copy.Serialize() & copy.LockedMessage)
        Dim err As String = "none"
        ' When DocumentImage is set, those bytes are returned without reading the disk.
        Assert.Equal(New Byte() {1, 2}, d.GetDocumentBytes(err))
        d.DocumentImage = Nothing
        d.DocumentShare = _db.Folder
        d.DocumentPath = "\page.tif"
        File.WriteAllBytes(d.DocumentFullPath, {3})
        Assert.Equal(New Byte() {3}, d.GetDocumentBytes(err))
        ' On success the error text is left as it was.
        Assert.Equal("none", err)
        d.DocumentPath = "missing.tif"
        Assert.Null(d.GetDocumentBytes(err))
        ' A missing file gives Nothing and puts the exception text in err.
        Assert.Contains("FileNotFoundException", err)
    End Sub

    <Fact>
    Public Async Function DocumentsInErrorAndTaskQueue() As Task
        ManageDocumentsInError.Reset()
        Assert.Equal("No documents in error", ManageDocumentsInError.Message())
        ManageDocumentsInError.Add(1, "a.pdf")
        ' Adding the same id twice keeps one entry, as the id list shows.
        ManageDocumentsInError.Add(1, "b.pdf")
        ManageDocumentsInError._docsThatCanNotBeProcessedEver.Add(1, New DicValue With {._documentId = 1})
        ManageDocumentsInError._docsThatCanNotBeProcessedEver.Add(2, New DicValue With {._documentId = 2})
        Assert.Equal({1, 2}, ManageDocumentsInError.InErrorIds)
        Assert.Contains("[DocumentID]=1 [Path]=a.pdf", ManageDocumentsInError.DocumentIdInError())
        Assert.Equal("Retry 1 as waiting for retry and 2 as not convertible.", ManageDocumentsInError.Message())
        ManageDocumentsInError.Init(3)
        ' After Init(3) one id counts as in error, while Init(0) clears the count and leaves the
        ' two ids listed.
        Assert.Equal(1, ManageDocumentsInError.InErrorCount)
        ManageDocumentsInError.Init(0)
        Assert.Equal("0|2", $"{ManageDocumentsInError.InErrorCount}|{ManageDocumentsInError.InErrorIds.Count}")
        ManageDocumentsInError.Reset()
        Assert.Empty(ManageDocumentsInError.InErrorIds)
        ' One thread adds while another lists and clears.
        Dim adding As Task = Task.Run(Sub()
                                          For id As Integer = 1 To 100000
                                              ManageDocumentsInError.Add(id, "p.pdf")
                                          Next
                                      End Sub)
        While Not adding.IsCompleted
            ManageDocumentsInError.DocumentIdInError()
            ManageDocumentsInError.InErrorIds.ToList()
            ManageDocumentsInError.Init(0)
        End While
        Await adding
        ManageDocumentsInError.Reset()

        Dim running As Integer = 0, most As Integer = 0, completed As Integer = 0
        ' Pre-creating pool threads lets both queue slots start without the pool's ramp-up delay.
        ThreadPool.SetMinThreads(8, 8)
        Dim errors As New List(Of String)
        Dim queue As New TaskQueue(2) With {
            .TaskComplete = Sub(p) Interlocked.Increment(completed),
            .TaskError = Sub(p, log) errors.Add($"{p.Document.DocumentID} {log} {p.Exception.GetType.Name}")}
        For i As Integer = 1 To 5
            ' Jobs 1 to 4 are unstarted tasks. Job 5 has already completed, and starting a
            ' completed task throws InvalidOperationException, which TaskError reports.
            Dim job As Task(Of Integer) = If(i = 5, Task.FromResult(0), New Task(Of Integer)(Function()
                                                 Dim now As Integer = Interlocked.Increment(running)
                                                 ' Records the highest number of jobs running at
                                                 ' once, which must not pass the queue limit of 2.
                                                 SyncLock errors : most = Math.Max(most, now) : End SyncLock
                                                 Thread.Sleep(200)
                                                 Interlocked.Decrement(running)
                                                 Return 1
                                             End Function))
            Dim pending = queue.Enqueue(New cDocument With {.DocumentID = i}, $"log{i}", job)
        Next
        Await queue.WaitForAll()
        ' completed counts all five jobs, the failed one included.
        Assert.Equal("2|5", $"{most}|{completed}")
        Assert.Equal({"5 log5 InvalidOperationException"}, errors)

        ' Jobs that end at the same moment leave the queue empty, so WaitForAll returns at once.
        queue = New TaskQueue(8) With {.TaskComplete = Sub(p) Return, .TaskError = Sub(p, log) Return}
        ' Two thousand rounds give a race between jobs that end together a chance to show.
        For round As Integer = 1 To 2000
            Using gate As New ManualResetEventSlim
                Dim pending = Enumerable.Range(1, 8).Select(Function(i) queue.Enqueue(New cDocument, "", New Task(Of Integer)(Function() If(gate.Wait(1000), 1, 0)))).ToList
                gate.Set()
                Await Task.WhenAll(pending)
            End Using
            Dim waiting As Task = queue.WaitForAll()
            ' WaitForAll must finish within a second of the jobs ending.
            Assert.Same(waiting, Await Task.WhenAny(waiting, Task.Delay(1000)))
        Next
    End Function

    <Fact>
    Public Sub WordFileBecomesPdfAndRecordFollows()
        Dim docf As String = Path.Combine(_db.Folder, "word\order.docf")
        SqlStandIn.WriteWordFile(docf)
        Dim id As Integer = AddRow(40, "word\order.docf", "docf")
        ' The empty result means the conversion and the row update both worked; true asks for the
        ' docf file to be deleted.
        Assert.Equal("", BackGroundThreadForMsWord.ProcessWork(id, docf, "word\order.docf", _db.ConnectionString, True))
        Dim pdf As Byte() = File.ReadAllBytes(Path.Combine(_db.Folder, "word\order.pdf"))
        Assert.Equal(1, FENRIZA.Shared.ImageManipulation.PDFHelper.GetPageCount(pdf))
        Assert.Equal("word\order.pdf|pdf", Value(Of String)("select DocumentPath + '|' + DocumentExtension from tblDocument where DocumentID = @id", New With {id}))
        Assert.False(File.Exists(docf))

        ' A password-protected docx is an OLE compound file holding an EncryptedPackage stream.
        Dim locked As String = Path.Combine(_db.Folder, "word\locked.docx")
        ' 1024 bytes leave the scan room to reach offset 640, since it stops 128 bytes before the
        ' end.
        Dim cfb(1023) As Byte
        ' The eight-byte header signature that IsPasswordProtected compares at offset 0.
        BitConverter.GetBytes(&HE11AB1A1E011CFD0UL).CopyTo(cfb, 0)
        cfb(30) = 9
        ' 640 is 512 plus two 64-byte steps, so the scan reads the 32-byte name "EncryptedPackage"
        ' there.
        Text.Encoding.Unicode.GetBytes("EncryptedPackage").CopyTo(cfb, 640)
        ' 704 is 640 + 64, where the scan expects the value 34.
        cfb(704) = 34
        File.WriteAllBytes(locked, cfb)
        Dim lockedId As Integer = AddRow(41, "word\locked.docx", "docf")
        ' Runs the conversion on the calling thread, the path that skips the worker thread.
        Profile._convertWordInSeperateThread = False
        Assert.Contains("ERR_Password_Protected", BackGroundThreadForMsWord.ProcessWork(lockedId, locked, "word\locked.docx", _db.ConnectionString, True))
        ' Restored so that later use runs the conversion on its own thread again.
        Profile._convertWordInSeperateThread = True
        Assert.True(File.Exists(locked))
        ' A failed conversion leaves both the file and its row untouched.
        Assert.Equal("docf", Value(Of String)("select DocumentExtension from tblDocument where DocumentID = @lockedId", New With {lockedId}))
    End Sub
End Class
