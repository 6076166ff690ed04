' Converts queued document records between PDF, TIFF and doc formats, and records each outcome in
' the database through Data.dDocuments. ConvertFiles drives each run: it fetches pending documents
' and keeps one row per source table and ID. It checks each file for locks and size in parallel,
' then calls ConvertDocument for the rest in parallel, up to the configured core count.
' ConvertDocument picks a path by target format and extension: to PDF through ConvertPDFToPDFA and
' OCRPDF, ConvertTiffToPdf or ConvertDocToPDF, or to TIFF through ConvertPdfToTiff into the
' per-thread _imagesBuiltFromPdf list, which ProcessConvertedTiffs saves and LogConvertedTiffs
' counts and clears. Failures are collected in ManageDocumentsInError or marked by setting the
' record's extension to an ERR_ value, and all progress goes out through the WriteLogEntry and
' DebugEntry events.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports FENRIZA.Shared.ImageManipulation.OCR
Imports FENRIZA


Namespace Business
''' <summary>
''' Instance fields hold only run-level state such as the no-work flag, the log purge stopwatch and
''' the temp folder; each document's state travels in its cDocument and in ByRef parameters, apart
''' from the thread-static page list.
''' </summary>
Public NotInheritable Class bDocuments

#Region "Events"

    Public Event Message(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ConvertDocuments(ByVal docs As List(Of Common.cDocument))
    Public Event CompletedDocuments(ByVal id As Integer, ByVal docs As List(Of Common.cDocument))

    Public Event UpdateProgess(ByVal id As Integer, ByVal value As Integer)
    Public Event BadDocument(ByVal id As Integer)

    ''' <summary>
    ''' Raised for every log line in this class; the call sites here pass 0, 1 or 2 as the type, a
    ''' category and the message text.
    ''' </summary>
    Public Event WriteLogEntry(ByVal type As Integer, ByVal category As String, ByVal message As String)
    ''' <summary>
    ''' Carries a debug log file path and the text to add to it; DebugLog raises it only when that
    ''' path is not empty.
    ''' </summary>
    Public Event DebugEntry(ByVal logFile As String, ByVal message As String)

#End Region

#Region "Declarations"

#End Region

#Region "Private Variables, Constants, Etc."
    Private _firstUse As Boolean = True
    ''' <summary>
    ''' Set again whenever a run finds work, so "No work pending." is logged once per idle stretch
    ''' rather than on every empty poll.
    ''' </summary>
    Private _noWorkMsgNeeded As Boolean = True

    ''' <summary>
    ''' Created on first use and restarted after each purge, so the age check in DeleteLogFolders
    ''' measures time since the last purge.
    ''' </summary>
    Private _LogDeleteStopWatch As Stopwatch = Nothing
    ''' <summary>
    ''' Deletes subfolders of folder created more than minutes ago, but only when that many minutes
    ''' have passed since the last purge or forceDeleteNow is set. With minutes = 60, a folder
    ''' created 61 minutes ago is removed with its files and one created 59 minutes ago stays. Every
    ''' error is swallowed, so a failed purge never stops a conversion run.
    ''' </summary>
    Private Sub DeleteLogFolders(ByVal folder As String, ByVal minutes As Integer, ByVal forceDeleteNow As Boolean)
        Try
            If IsNothing(_LogDeleteStopWatch) Then
                _LogDeleteStopWatch = New Stopwatch
                _LogDeleteStopWatch.Start()
            End If
            ' Elapsed time is compared in milliseconds, e.g. 30 minutes gives 30 * 1000 * 60 =
            ' 1,800,000.
            If _LogDeleteStopWatch.ElapsedMilliseconds > (minutes * 1000 * 60) Or forceDeleteNow Then
                Try
                    ' Creating a missing folder lets GetDirectories run on a fresh debug path
                    ' instead of throwing.
                    If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                    Dim diTop As New DirectoryInfo(folder)
                    ' Cut-off time: only folders created before now minus minutes are deleted.
                    Dim timeForLogs As DateTime = DateTime.Now.AddMinutes(-minutes)
                    For Each di In diTop.GetDirectories()
                        If di.CreationTime < timeForLogs Then
                            ' Files at the top of the folder are deleted first, then the folder
                            ' itself with everything below it through the recursive delete.
                            For Each fil In di.GetFiles()
                                fil.Delete()
                            Next
                            di.Delete(True)
                        End If
                    Next
                    ' Stop, Reset and Restart leave the stopwatch running from zero, which starts
                    ' the next purge interval.
                    _LogDeleteStopWatch.Stop()
                    _LogDeleteStopWatch.Reset()
                    _LogDeleteStopWatch.Restart()
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Pages rendered by ConvertPdfToTiff, saved by ProcessConvertedTiffs and counted by
    ''' LogConvertedTiffs. One list per thread, since ConvertFiles converts documents in parallel.
    ''' </summary>
    <ThreadStatic> Private Shared _imagesBuiltFromPdf As List(Of AbcDocEntry)
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Empty means unset; the getter then falls back to the system temp folder.
    ''' </summary>
    Private _TempFilePath As String = String.Empty
    ''' <summary>
    ''' Working folder handed to the PDF helper objects; setting it creates the folder if it is
    ''' missing.
    ''' </summary>
    Public Property TempFilePath() As String
        Get
            If _TempFilePath = String.Empty Then
                _TempFilePath = Path.GetTempPath
            End If
            Return _TempFilePath
        End Get
        Set(ByVal value As String)
            _TempFilePath = value
            If Not Directory.Exists(_TempFilePath) Then Directory.CreateDirectory(_TempFilePath)
        End Set
    End Property

    ''' <summary>
    ''' Checks to see if a file can be converted of it is locked by an other process
    ''' </summary>
    ''' <param name="filePathAndName"></param>
    ''' <returns></returns>
    Public Function CanLockFile(filePathAndName As String, ByVal documentId As Integer, ByVal connectionString As String) As String
        ' Default result, kept when at least one locking process is found.
        Dim message = String.Format("Document {0} locked by other process.", filePathAndName)
        Try
            If FileUtil.WhoIsLocking(filePathAndName).Count = 0 Then
                message = String.Empty
            End If
        Catch fex As FileNotFoundException
            message = fex.Message
            ' The record is marked in the database as well as reported, because the file is gone.
            Dim daD As New Data.dDocuments(connectionString)
            daD.ChangeDocumentExtension(documentId, Data.dDocuments.ERR_NotFound)
        Catch ex As Exception
            message = ex.Message
        End Try
        Return message
    End Function

    ''' <summary>
    ''' Returns a message for files under 50 bytes (a 49-byte file is rejected, a 50-byte one
    ''' passes) or for any error reading the length, such as a missing file; an empty string means
    ''' the size check passed.
    ''' </summary>
    Public Function FileSizeOnDisk(ByVal fileName As String) As String
        Dim message = String.Empty
        Try
            Dim myFile As New System.IO.FileInfo(fileName)
            If myFile.Length < 50 Then
                message = fileName + " is too small to be a image file."
            End If
        Catch ex As Exception
            message = ex.Message
        End Try
        Return message
    End Function

    ''' <summary>
    ''' Runs one pass over all pending documents and returns the number of distinct source documents
    ''' found, counting those rejected by the lock and size checks. It returns 0 when a stop is
    ''' requested or the documents cannot be read. Rejected and failed documents are added to
    ''' ManageDocumentsInError, whose InErrorIds go into the next fetch.
    ''' </summary>
    Public Function ConvertFiles(ByVal connectionString As String, ByVal storeInDb As Boolean, ByVal deleteSourceFile As Boolean, ByVal debugMode As Boolean, ByVal debugPath As String, tempFolder As String, ByVal consoleSettings As String) As Integer
        ' The PDF library licence is installed on every call, before the stop check.
        FENRIZA.Shared.ImageManipulation.PDFHelper.InstallLicense()
        ' A stop request returns before the temp folder, pending deletes or database are touched.
        If Profile._StopProcess Then
            Return 0
        End If
        ' Going through the property creates the folder if it is missing.
        TempFilePath = tempFolder
        ' Retries deletions queued earlier; their messages come back through MessageWrapper.
        DeleteFilesWhenAvailable.DeleteFilesList(AddressOf MessageWrapper)
        Try
            ' Working sits next to the running assembly and is removed with all its contents; a
            ' failure here is ignored.
            Dim zWorkingFolder = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "Working")
            If IO.Directory.Exists(zWorkingFolder) Then
                IO.Directory.Delete(zWorkingFolder, True)
            End If
        Catch ex As Exception
            'Swallow it, tried to delete working folder because the engine should not be executable and running by any other tool while running. Don't want to have more than one process running at the same time.
        End Try
        ' forceDeleteNow = True purges old debug folders at the start of every run, regardless of
        ' the stopwatch.
        DeleteLogFolders(debugPath, Profile._DebugDeleteLogAfterMinutes, True)

        ' Starts as the number of rows fetched; it is used for logging only, since the return
        ' value is total.
        Dim didWork As Integer = 0
        Dim documents As List(Of Common.cDocument)
        Dim bGetStoreAsPdfFromDb As Boolean = False
        Try
            Dim zData As New Data.dDocuments(connectionString)
            bGetStoreAsPdfFromDb = zData.GetStoreAsPDF()
            ' IDs already in error are passed to the fetch.
            documents = zData.GetDocuments(ManageDocumentsInError.InErrorIds)
            didWork = documents.Count

            If didWork > 0 Then
                _noWorkMsgNeeded = True
                ' The logged count subtracts documents already in error, e.g. 12 rows with 3 in
                ' error logs 9.
                RaiseEvent WriteLogEntry(0, "Conversion", "Documents to attempt to convert: " & (didWork - ManageDocumentsInError.InErrorCount).ToString)
            End If
            ' Documents whose output name clashed under standard naming rules are reported on
            ' every run.
            If ManageDocumentsInError._docsThatCanNotBeProcessedEver.Count > 0 Then
                For Each v In ManageDocumentsInError._docsThatCanNotBeProcessedEver
                    Dim id = v.Key
                    Dim pathAndFile = v.Value
                    RaiseEvent WriteLogEntry(1, "Conversion", id.ToString + " " + pathAndFile._PathAndFile + " already exist on disk and cannot be processed")
                Next
            End If
            ' Documents in error take precedence over the no-work message; debug runs also pause
            ' for 1.5 seconds here.
            If ManageDocumentsInError.InErrorCount > 0 Then
                RaiseEvent WriteLogEntry(1, "Conversion", ManageDocumentsInError.DocumentIdInError())
                If debugMode Then
                    Threading.Thread.Sleep(1500)
                End If
            ElseIf didWork = 0 AndAlso _noWorkMsgNeeded Then
                _noWorkMsgNeeded = False
                RaiseEvent WriteLogEntry(0, "Conversion", "No work pending.")
            End If
        Catch ex As Exception
            ' Any failure to read the queue ends the run with 0 before any file is touched.
            RaiseEvent WriteLogEntry(0, "Error: ", "Connection Error or Cannot Get Documents" & ex.ToString)
            Return 0
        End Try
        Dim convertedCount As Integer = 0
        ' ManageDocumentsInError gets the fetched row count before this run adds any failures.
        ManageDocumentsInError.Init(documents.Count)
        RaiseEvent WriteLogEntry(0, "Conversion", "Checking Documents At Disk")
        ' Rows with the same SourceTableName and SourceTableID form one document, and only the row
        ' whose DocumentExtension sorts first is kept, so a group with pdf and tif rows is
        ' processed through its pdf row.
        Dim documentsGroupedPerDcoument As List(Of Common.cDocument) = (From row In documents _
            Group By DocumentIdentifier = New With {Key row.SourceTableName, Key row.SourceTableID} Into Group _
            Select (From subrow In Group Order By subrow.DocumentExtension Ascending).First).ToList

        ' The lock and size checks run in parallel and only store messages on each document;
        ' logging and error bookkeeping follow in the sequential loop below. The size check is
        ' skipped for locked files.
        Parallel.ForEach(documentsGroupedPerDcoument, Sub(d As Common.cDocument)
                                                          d.LockedMessage = CanLockFile(d.DocumentFullPath, d.DocumentID, connectionString)
                                                          If String.IsNullOrWhiteSpace(d.LockedMessage) Then
                                                              d.SizeAtDiskMessage = FileSizeOnDisk(d.DocumentFullPath)
                                                          End If
                                                      End Sub)

        For Each d In documentsGroupedPerDcoument
            If Not String.IsNullOrWhiteSpace(d.LockedMessage) Then
                RaiseEvent WriteLogEntry(2, $"LockMessage - {d.LockedMessage}", d.Serialize)
                ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
            ElseIf Not String.IsNullOrWhiteSpace(d.SizeAtDiskMessage) Then
                RaiseEvent WriteLogEntry(2, $"SizeAtDisk - {d.SizeAtDiskMessage}", d.Serialize)
                ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
                ' Undersized files are also marked ERR_0_LEN in the database; locked files are
                ' only listed in error.
                Dim dData As New Data.dDocuments(connectionString)
                dData.ChangeDocumentExtension(d.DocumentID, Data.dDocuments.ERR_0_LEN)
            End If
        Next
        ' Only documents that passed both checks are converted.
        Dim documentsToConvert = (From row In documentsGroupedPerDcoument Where String.IsNullOrWhiteSpace(row.LockedMessage) AndAlso String.IsNullOrWhiteSpace(row.SizeAtDiskMessage)).ToList
        ' Counted before conversion, so the return value includes rejected documents.
        Dim total = documentsGroupedPerDcoument.Count
        RaiseEvent WriteLogEntry(0, "Conversion", "Starting Conversion of Documents")

        ' At most Profile._CPU_CoresToUse documents convert at once. Each iteration has its own
        ' locals, while convertedCount is shared and so is raised with Interlocked.
        Parallel.ForEach(documentsToConvert, New ParallelOptions With {.MaxDegreeOfParallelism = Profile._CPU_CoresToUse},
            Sub(d As Common.cDocument)
                Dim ok As Boolean = True
                ' Passed ByRef into ConvertDocument. 0 means nothing was produced and -1 that a
                ' to-PDF path ran; TIFF mode leaves a positive value after pages were saved or
                ' after the doc path ran.
                Dim conversionCounter = 0
                Dim workingPath As String = String.Concat("Attempting to convert document" & vbCrLf, d.Serialize)
                RaiseEvent WriteLogEntry(0, "Start Conversion", workingPath)
                Dim zLogFileName As String = ""
                If debugMode Then
                    ' debugPath is joined by plain concatenation, so it needs its trailing
                    ' separator. Colons and slashes in the timestamp are replaced so the text can
                    ' be a folder name, and log.txt sits inside that folder.
                    zLogFileName = Path.Combine(String.Format("{0}{1}_{2} {3}", debugPath, d.SourceTableName, d.SourceTableID, Now.ToString.Replace(":", "_").Replace("/", "-")), "log.txt")
                    DebugLog(zLogFileName, "Conversion Start", workingPath + vbCrLf + Now.ToString)
                End If
                Try
                    ' The inner Try lets a conversion exception be logged and still reach the
                    ' zero-result check below.
                    Try
                        ConvertDocument(connectionString, storeInDb, d, conversionCounter, deleteSourceFile, debugMode, debugPath, zLogFileName, bGetStoreAsPdfFromDb)
                    Catch ex As Exception
                        RaiseEvent WriteLogEntry(2, "Conversion", ex.ToString & vbCrLf & d.Serialize)
                        If debugMode Then
                            ' In debug mode an exception forces the zero-result handling, whatever
                            ' value had been set before.
                            conversionCounter = 0
                            DebugLog(zLogFileName, "ERROR", ex.ToString)
                        End If
                    End Try
                    ' A zero result means no output: a missing source is marked ERR_NotFound and
                    ' an existing one is listed in error.
                    If conversionCounter = 0 Then
                        'no file saved. try to set Extension to ERR_NotFound
                        If Not IO.File.Exists(d.DocumentFullPath) Then
                            Dim fData As New Data.dDocuments(connectionString)
                            Dim zErrMessage = fData.ChangeDocumentExtension(d.DocumentID, Data.dDocuments.ERR_NotFound)
                            RaiseEvent WriteLogEntry(2, zErrMessage + vbCrLf, "")
                        Else
                            ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
                        End If

                        ok = False
                    End If
                Catch ex As Exception
                    RaiseEvent WriteLogEntry(2, "Conversion", ex.ToString & vbCrLf & d.Serialize)
                    ok = False
                    ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
                Finally
                    If conversionCounter >= 0 Then
                        If ok Then
                            RaiseEvent WriteLogEntry(0, "Conversion", "Conversion Complete" & vbCrLf & d.Serialize)
                        End If
                    End If
                    ' Only documents with ok still True are counted, and that includes the -1
                    ' results of the to-PDF paths.
                    If ok Then
                        Threading.Interlocked.Increment(convertedCount)
                    End If

                End Try    'if files were put back(conversionCounter < 0), no need to look for them.
            End Sub)


        ' The summary uses the fetched row count, not the grouped count that is returned.
        Dim stringBuilderForConvertedDocumentLog = New StringBuilder
        stringBuilderForConvertedDocumentLog.Append("Source Document Count: " & documents.Count.ToString & vbCrLf)
        stringBuilderForConvertedDocumentLog.Append("Final Converted Document Count: " & convertedCount.ToString)
        RaiseEvent WriteLogEntry(0, "Conversion", stringBuilderForConvertedDocumentLog.ToString)

        Return total
    End Function

    ''' <summary>
    ''' Repeats the zero-result handling of ConvertFiles for a ProcessDocument: a missing file is
    ''' marked ERR_NotFound and an existing one is listed in error. The completion message is logged
    ''' only when Result is 0.
    ''' </summary>
    Private Sub LogAfterComplete(ByVal connectionString As String, ByVal procDoc As ProcessDocument)
        If procDoc.Result = 0 Then
            If Not File.Exists(procDoc.Document.DocumentFullPath) Then
                Dim dData As New Data.dDocuments(connectionString)
                Dim message = dData.ChangeDocumentExtension(procDoc.Document.DocumentID, Data.dDocuments.ERR_NotFound)
                RaiseEvent WriteLogEntry(2, message + vbCrLf, String.Empty)
            Else
                ManageDocumentsInError.Add(procDoc.Document.DocumentID, procDoc.Document.DocumentFullPath)
            End If
            RaiseEvent WriteLogEntry(0, "Conversion", "Conversion Complete" & vbCrLf & procDoc.Document.Serialize)
        End If

    End Sub

    ''' <summary>
    '''  Converts a file into multiple tiff files based on number of pages
    ''' </summary>
    ''' <param name="d"></param>
    ''' <remarks></remarks>
    Private Sub ConvertDocument(ByVal connectionstring As String, ByVal storeInDB As Boolean, ByVal d As Common.cDocument, ByRef result As Integer, ByVal deleteSourceFile As Boolean, ByVal debugMode As Boolean, ByVal debugPath As String, ByVal _log As String, Optional storeAsPdf As Boolean = False)
        ' Set by ProcessConvertedTiffs to the ID given to the latest new page record.
        Dim idOfNextDocument As Integer
        ' The whenSuccess values stay at their empty defaults unless a page file is written, and
        ' ProcessConvertedTiffs backs up the source only when this ID is not 0.
        Dim whenSuccessDocumentID As Integer = 0
        Dim whenSuccessSourceTableID As Integer = 0
        Dim whenSuccessDocumentExtension As String = String.Empty
        Dim whenSuccessSourceTableName As String = String.Empty
        ' Set ByRef during rendering; the inner catch reads it to decide whether to mark
        ' ERR_Corrupt.
        Dim tifCorruptionSuspected As Boolean = False
        ' Empty image for page records whose bytes go to disk instead of the database.
        Dim blank() As Byte = {}
        ' Captured before any step rewrites d.DocumentPath, so the later .pdf check and source
        ' delete use the path the run started with.
        Dim originalDocumentFullPath As String = d.DocumentFullPath

        'lets check to see if the file is on the disk
        If d.DocumentPath.Trim.Length = 0 AndAlso d.DocumentImage Is Nothing Then
            ' With neither a path nor an image there is nothing to read, and result 0 makes
            ' ConvertFiles treat the document as failed.
            RaiseEvent WriteLogEntry(1, "Convert Document", "Document Path and/or Document Image do not exist" & vbCrLf & d.Serialize)
            If debugMode Then DebugLog(_log, "Document Path and/or Document Image do not exist", d.Serialize)
            result = 0
            Exit Sub
        Else
            ' A missing file is marked ERR_NotFound and result is set to 0, but the method still
            ' goes on to the steps below.
            If Not File.Exists(d.DocumentFullPath) Then
                Dim dData As New Data.dDocuments(connectionstring)
                Dim message = dData.ChangeDocumentExtension(d.DocumentID, Data.dDocuments.ERR_NotFound)
                RaiseEvent WriteLogEntry(2, message + vbCrLf, String.Empty)
                If debugMode Then DebugLog(_log, message + d.DocumentFullPath, d.Serialize)
                result = 0
            End If
        End If

        ' _imagesBuiltFromPdf is kept per thread, so it is made anew before each document.
        _imagesBuiltFromPdf = New List(Of AbcDocEntry)
        ' The outer Try turns any failure, including the rethrow from the inner catch, into a log
        ' entry, and its Finally runs LogConvertedTiffs in every case, even after the Exit Sub
        ' statements.
        Try
            Try
                ' To-PDF mode: result becomes -1 for each handled extension, and the method exits
                ' before the TIFF saving step; the Finally still runs but leaves result alone
                ' because storeAsPdf is True.
                If storeAsPdf Then
                    RaiseEvent WriteLogEntry(0, "CONVERT to PDF", "START" & vbCrLf & d.Serialize)
                    If debugMode Then DebugLog(_log, "CONVERT to PDF - START", d.Serialize)
                    'CONVERT to PDF
                    Dim zDocumentExtension As String = d.DocumentExtension.ToLower
                    ' Only PDFs not already PDF/A are converted here; a PDF/A input falls through
                    ' to the final Else and is listed in error.
                    If zDocumentExtension = "pdf" AndAlso Not d.IsPDFA Then
                        result = -1

                        Dim pdfaResult As Integer = ConvertPDFToPDFA(connectionstring, d, deleteSourceFile, debugMode, _log)

                        'Ocr PDF file if not OCRed
                        If pdfaResult = 1 AndAlso Profile._OCRTiff AndAlso Not d.OCRed Then
                            ' OCR runs only after a successful PDF/A step, with OCR enabled and
                            ' the record not yet OCRed, and it works on the path ConvertPDFToPDFA
                            ' just set.
                            OCRPDF(connectionstring, d, deleteSourceFile, debugMode, _log)
                        End If
                    ElseIf zDocumentExtension = "tif" OrElse zDocumentExtension = "tiff" Then
                        result = -1
                        ' The return value is not used; ConvertTiffToPdf records its own failures
                        ' in ManageDocumentsInError.
                        ConvertTiffToPdf(connectionstring, d, deleteSourceFile, debugMode, _log, storeAsPdf)
                    ElseIf zDocumentExtension = "doc" OrElse zDocumentExtension = "docx" OrElse zDocumentExtension = "docf" Then
                        result = -1
                        ConvertDocToPDF(connectionstring, d, deleteSourceFile, debugMode, _log)
                    Else
                        ' Unsupported extension: result stays as passed in, which is 0 from
                        ' ConvertFiles, so the caller treats the document as failed too.
                        RaiseEvent WriteLogEntry(2, "CONVERT to PDF", "NOTHING TO DO FOR THIS FILE" & vbCrLf & d.Serialize)
                        ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
                    End If
                    Exit Sub
                Else
                    'CONVERT to TIFF
                    RaiseEvent WriteLogEntry(0, "CONVERT to TIFF", "START" & vbCrLf & d.Serialize)

                    If debugMode Then DebugLog(_log, "CONVERT to TIFF - START", d.Serialize)
                    Dim zDocumentExtension As String = d.DocumentExtension.ToLower
                    ' TIFF mode renders PDFs into _imagesBuiltFromPdf; any other extension apart
                    ' from the doc types leaves the list empty, so the saving step adds nothing
                    ' and result stays 0.
                    If zDocumentExtension = "pdf" Then
                        tifCorruptionSuspected = ConvertPdfToTiff(d, deleteSourceFile, debugMode, tifCorruptionSuspected, _log, originalDocumentFullPath)
                    ElseIf zDocumentExtension = "doc" OrElse zDocumentExtension = "docx" OrElse zDocumentExtension = "docf" Then
                        ' Doc files become PDFs even in TIFF mode; the returned 1 becomes the
                        ' result and the saving step is skipped.
                        result = ConvertDocToPDF(connectionstring, d, deleteSourceFile, debugMode, _log)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                RaiseEvent WriteLogEntry(2, "CONVERT to PDF", "FAILED" & ex.ToString & vbCrLf & vbCrLf & d.Serialize)
                If debugMode Then DebugLog(_log, "CONVERT to PDF - FAILED ", ex.ToString & vbCrLf & vbCrLf & d.Serialize)
                result = 0
                ' The record is marked ERR_Corrupt only when rendering flagged possible corruption
                ' and the profile allows the marking.
                If tifCorruptionSuspected And Profile._MarkCorruptFileWith_ErrCorrupt Then
                    DebugLog(_log, "File marked ERR_Corrupt", String.Empty)
                    Dim dData As New Data.dDocuments(connectionstring)
                    dData.ChangeDocumentExtension(d.DocumentID, Data.dDocuments.ERR_Corrupt)
                End If
                ' Rethrown as ApplicationException so the outer catch logs it and
                ' ProcessConvertedTiffs is skipped.
                Throw New ApplicationException(ex.Message)
            End Try
            ' The storeInDB flag becomes storeAsImage there, deciding whether page bytes go to the
            ' database or to files.
            ProcessConvertedTiffs(connectionstring, d, result, deleteSourceFile, debugMode, storeAsPdf, whenSuccessDocumentID, whenSuccessSourceTableID, whenSuccessDocumentExtension, whenSuccessSourceTableName, blank, _log, originalDocumentFullPath, idOfNextDocument, storeInDB)
        Catch ex As Exception
            ' Clearing the list makes the Finally add no pages, so result stays as the failed step
            ' left it.
            _imagesBuiltFromPdf.Clear()
            RaiseEvent WriteLogEntry(2, "Conversion", ex.ToString & vbCrLf & d.Serialize)
            If debugMode Then DebugLog(_log, "ERROR", ex.ToString)
            Exit Sub
        Finally
            ' In TIFF mode for a .pdf source this adds the page count to result and clears the
            ' list, e.g. result 1 after saving plus 4 pages gives 5.
            result = LogConvertedTiffs(d, result, debugMode, storeAsPdf, _log, originalDocumentFullPath)
        End Try

        ' Reached only after a TIFF-mode run with no exception and no Exit Sub; it retries pending
        ' deletions such as a source queued by ProcessConvertedTiffs.
        DeleteFilesWhenAvailable.DeleteFilesList(AddressOf MessageWrapper)
    End Sub

    ''' <summary>
    ''' Replaces the current PDF with an OCRed copy whose name ends in _ocr, updates the record's
    ''' path, type and page count, and points d.DocumentPath at the new file. A database error
    ''' leaves d unchanged, lists the document in error and returns 1, and an exception returns 0.
    ''' The old file is queued for deletion only after the database accepted the new path.
    ''' </summary>
    Private Function OCRPDF(ByVal connectionstring As String, ByVal d As Common.cDocument, ByVal deleteSourceFile As Boolean, ByVal debugMode As Boolean, ByVal _log As String) As Integer
        RaiseEvent WriteLogEntry(0, "OCR PDF", "START" & vbCrLf & d.Serialize)

        ' The debug copy goes into the folder that holds this document's log.txt, so _log must
        ' contain a backslash whenever debugMode is on.
        If debugMode Then DebugImage(d.DocumentFullPath, d.DocumentPath, _log.Substring(0, _log.LastIndexOf("\")))

        ' DebugLog does nothing when _log is empty, so outside debug mode this line has no effect.
        DebugLog(_log, "PDF Doc " & d.DocumentFullPath & " OCRing.", d.Serialize)
        Try
            Dim bytes As Byte() = FENRIZA.Shared.ImageManipulation.OCR.OCRPDF(System.IO.File.ReadAllBytes(d.DocumentFullPath))
            Dim pageCount As Integer = FENRIZA.Shared.ImageManipulation.PDFHelper.GetPageCount(bytes)
            ' Name trace: x_a.pdf becomes x_a_ocr.pdf through ReplaceExtension and then x_ocr.pdf,
            ' so the PDF/A suffix is replaced rather than stacked; x.pdf becomes x_ocr.pdf
            ' directly.
            File.WriteAllBytes(ReplaceExtension(d.DocumentFullPath, "_ocr.pdf").Replace("_a_ocr", "_ocr"), bytes)
            'update the DocumentPath In the database
            Dim dData As New Data.dDocuments(connectionstring)
            ' The database gets the relative path, built the same way as the file name above.
            Dim zError As String = dData.ChangeImageInformation(d.DocumentID, ReplaceExtension(d.DocumentPath, "_ocr.pdf").Replace("_a_ocr", "_ocr"), "PDF", "PDFA", True, pageCount, "")
            'if there is no error updating the db then update the Document Path
            Dim zOldDocPath As String = d.DocumentFullPath
            If String.IsNullOrWhiteSpace(zError) Then
                d.DocumentPath = ReplaceExtension(d.DocumentPath, "_ocr.pdf").Replace("_a_ocr", "_ocr")
            Else
                DebugLog(_log, zError, d.Serialize)
                ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
                Return 1
            End If

            If deleteSourceFile Then DeleteFilesWhenAvailable.DeleteFile(zOldDocPath, True, Nothing) 'remove old document assuming it is the file just been OCRed. Don't want to have two versions of the document floating around.
        Catch ex As Exception
            ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
            RaiseEvent WriteLogEntry(2, "OCRPDF", ex.ToString)
            Return 0
        End Try
        RaiseEvent WriteLogEntry(0, "OCR PDF", "FINISH" & vbCrLf & d.Serialize)
        Return 1
    End Function

    ''' <summary>
    ''' Writes a PDF/A copy beside the source with _a before the extension, records the new path,
    ''' type and page count, and points d at the new file. The third helper argument is whether the
    ''' record has an original-document path. Returns 1 on success and also on a database error,
    ''' after listing the document in error, or 0 on an exception; ConvertDocument uses the value to
    ''' decide whether to OCR.
    ''' </summary>
    Private Function ConvertPDFToPDFA(ByVal connectionstring As String, ByVal d As Common.cDocument, ByVal deleteSourceFile As Boolean, ByVal debugMode As Boolean, ByVal _log As String) As Integer
        'Convert the pdf file into a pdfA file
        RaiseEvent WriteLogEntry(0, "PDF to PDFA", "START" & vbCrLf & d.Serialize)

        If debugMode Then DebugImage(d.DocumentFullPath, d.DocumentPath, _log.Substring(0, _log.LastIndexOf("\")))

        DebugLog(_log, "PDF Doc " & d.DocumentFullPath & " converting to PDFA.", d.Serialize)
        Try
            Dim bytes As Byte() = FENRIZA.Shared.ImageManipulation.PDFHelper.PDFToPDFA(System.IO.File.ReadAllBytes(d.DocumentFullPath), True, d.OriginalDocumentFullPath.Length > 0)
            Dim pageCount As Integer = FENRIZA.Shared.ImageManipulation.PDFHelper.GetPageCount(bytes)

            ' Example: docs\123.pdf is written as docs\123_a.pdf.
            File.WriteAllBytes(ReplaceExtension(d.DocumentFullPath, "_a.pdf"), bytes)
            'update the DocumentPath In the database
            Dim dData As New Data.dDocuments(connectionstring)
            Dim zError As String = dData.ChangeImageInformation(d.DocumentID, ReplaceExtension(d.DocumentPath, "_a.pdf"), "PDF", "PDFA", True, pageCount, "")
            'if there is no error updating the db then update the Document Path
            Dim zOldDocPath As String = d.DocumentFullPath
            If String.IsNullOrWhiteSpace(zError) Then
                d.DocumentPath = ReplaceExtension(d.DocumentPath, "_a.pdf")
            Else
                DebugLog(_log, zError, d.Serialize)
                ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
                Return 1
            End If

            If deleteSourceFile Then DeleteFilesWhenAvailable.DeleteFile(zOldDocPath, True, Nothing) 'remove old document assuming it is the file just been converted. Don't want to have two versions of the document floating around.
        Catch ex As Exception
            ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
            RaiseEvent WriteLogEntry(2, "ConvertPDFToPDFA", ex.ToString)
            Return 0
        End Try
        RaiseEvent WriteLogEntry(0, "PDF to PDFA", "FINISH" & vbCrLf & d.Serialize)
        Return 1
    End Function

    ''' <summary>
    ''' In TIFF mode, when the starting path ends with the lower-case .pdf, adds the number of
    ''' rendered pages to result and clears the per-thread list, e.g. result 1 and 3 pages gives 4.
    ''' Otherwise result passes through unchanged.
    ''' </summary>
    Private Function LogConvertedTiffs(d As Common.cDocument, result As Integer, debugMode As Boolean, storeAsPdf As Boolean, _log As String, originalDocumentFullPath As String) As Integer
        If Not storeAsPdf AndAlso originalDocumentFullPath.EndsWith(".pdf") AndAlso _imagesBuiltFromPdf IsNot Nothing Then
            RaiseEvent WriteLogEntry(0, "Convert Document", "Converted into " + _imagesBuiltFromPdf.Count.ToString + " record(s)")

            If debugMode Then DebugLog(_log, "Conversion Complete", "DocumentID: " & d.DocumentID & " converted into " + _imagesBuiltFromPdf.Count.ToString + " record(s)")
            result = result + _imagesBuiltFromPdf.Count
            _imagesBuiltFromPdf.Clear()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Saves one new record and one single-page file for each rendered page. It then backs up the
    ''' source record, updates the page count and deletes the source file, but only if every page
    ''' file was written.
    ''' </summary>
    Private Sub ProcessConvertedTiffs(connectionstring As String, d As Common.cDocument, ByRef result As Integer, deleteSourceFile As Boolean, debugMode As Boolean, storeAsPdf As Boolean, ByRef whenSuccessDocumentID As Integer, ByRef whenSuccessSourceTableID As Integer, ByRef whenSuccessDocumentExtension As String, ByRef whenSuccessSourceTableName As String, blank() As Byte, _log As String, originalDocumentFullPath As String, ByRef idOfNextDocument As Integer, storeAsImage As Boolean)
        RaiseEvent WriteLogEntry(0, "Conversion", "Image Information:" + vbCrLf + d.Serialize)
        ' Counts pages fully stored; after the loop it is compared with the list size to decide
        ' whether the source may be backed up or removed.
        Dim saveImageTries As Integer = 0
        ' Created anew for each page in debug mode, so the time logged after the loop covers the
        ' last page only.
        Dim first As Stopwatch = Nothing
        Dim resequencePageNumbers As Boolean = True
        ' Pages are numbered from the source's PageSequence: with PageSequence 3 and four pages
        ' they get 3, 4, 5 and 6.
        Dim counter As Integer = d.PageSequence - 1
        For Each i In _imagesBuiltFromPdf
            Dim convertBytes As Byte() = i._aByte
            If debugMode Then
                DebugLog(_log, "Creating New tblDocument Record", "")
                first = New Stopwatch
                first.Start()
            End If
            Dim dData As New Data.dDocuments(connectionstring)
            ' Each page gets a fresh record ID from the database before its path is built.
            idOfNextDocument = dData.GetNextDocumentID
            Dim pagenum As Integer
            Try
                ' Existing page numbers are shifted once, before the first page, to make room for
                ' the new count; if that call throws, this page gets number 1 and the counter does
                ' not advance.
                If resequencePageNumbers AndAlso Not storeAsPdf Then
                    resequencePageNumbers = False
                    dData.ResequencePageNumbers(_imagesBuiltFromPdf.Count, d)
                End If
                counter = counter + 1
                pagenum = counter
            Catch ex As Exception
                pagenum = 1
            End Try

            Dim dImage As New Common.cDocument
            If debugMode Then DebugLog(_log, "Creating new cDocument", "")
            ' CopyTo fills the new record from the source first; the assignments below then set
            ' its identity, type, storage and numbering.
            d.CopyTo(dImage)
            With dImage
                .SourceTableID = d.SourceTableID
                .SourceTableName = d.SourceTableName
                .DocumentShare = d.DocumentShare
                .CreateByUserID = d.CreateByUserID
                .ModifyByUserID = d.ModifyByUserID
                .DocumentID = idOfNextDocument
                .DocumentExtension = If(Not storeAsPdf, "tif", "pdf")
                ' With images stored in the database the record gets the page's bytes and no file
                ' path. Otherwise it gets an empty image and a generated path.
                If storeAsImage Then
                    .DocumentImage = convertBytes
                    .DocumentPath = String.Empty
                Else
                    .DocumentImage = blank
                    ' May replace the new record's ID and idOfNextDocument when the generated file
                    ' already exists.
                    GetDocumentPathAndShare(dImage, idOfNextDocument, d, pagenum, connectionstring)
                End If
                .ModifyDate = DateTime.Now
                .PageSequence = pagenum
                ' A DocumentSequence below 1 is raised to 1.
                If d.DocumentSequence < 1 Then
                    .DocumentSequence = 1
                Else
                    .DocumentSequence = d.DocumentSequence
                End If
                ' A copied CreateDate is kept; only an unset one becomes now.
                If .CreateDate = Nothing Then
                    .CreateDate = DateTime.Now
                End If
            End With
            If debugMode Then DebugLog(_log, "New Document object Created", dImage.Serialize)
            ' Test-only pause before the database write, given in seconds.
            If Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate > 0 Then
                Threading.Thread.Sleep(Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate * 1000)
            End If

            ' Page files are written only after the record is saved; a failed save leaves the page
            ' uncounted, so the source is then neither backed up nor deleted.
            Dim isImageSaved As Boolean = dData.SaveImage(dImage)

            If debugMode Then DebugLog(_log, "New Document Saved to Database", dImage.Serialize)
            If isImageSaved Then
                result = 1
                If Not storeAsImage Then
                    Try
                        ' In debug mode a copy of the page goes beside the log; a failure there
                        ' sets result to 0 and rethrows, ending the loop.
                        If debugMode Then ByteArray.ToFile(_log.Substring(0, _log.LastIndexOf("\")) + "\" + dImage.DocumentPath, convertBytes)
                    Catch ex As Exception
                        result = 0
                        Throw
                    End Try

                    ' Test-only: written page paths are collected for deletion after the test
                    ' cycle.
                    If Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle Then
                        Profile._FENRIZA_Test_Tifs_To_Delete.Add(dImage.DocumentFullPath)
                    End If
                    If debugMode Then DebugLog(_log, "Saving File to Disc", dImage.Serialize)
                    ' A False result leaves the page uncounted and the success values untouched.
                    If ByteArray.ToFile(dImage.DocumentFullPath, convertBytes) Then  'write the single page file to disc
                        ' Counts the pages saved, so the source is backed up and deleted only when
                        ' every page was.
                        saveImageTries = saveImageTries + 1
                        whenSuccessDocumentID = d.DocumentID
                        whenSuccessSourceTableID = d.SourceTableID
                        whenSuccessDocumentExtension = d.DocumentExtension
                        whenSuccessSourceTableName = d.SourceTableName
                    End If
                Else
                    If debugMode Then DebugLog(_log, "Deleting file/record from database, ImagesStoredInDB=True", d.Serialize)
                    ' Runs for every page saved this way, each time with the source document's ID.
                    ' It never sets the success fields, so the block after the loop is skipped in
                    ' this mode; the source file is deleted just before it.
                    dData.DeleteImage(d.DocumentID)    'delete the document from the database because ImagesStoredInDB is True
                    saveImageTries = saveImageTries + 1
                End If
            End If
            pagenum = pagenum + 1
        Next

        ' Store-in-database mode deletes the source here, once every page record was saved and
        ' source deletion is enabled.
        If storeAsImage AndAlso deleteSourceFile AndAlso saveImageTries = _imagesBuiltFromPdf.Count Then
            DeleteFilesWhenAvailable.DeleteFile(originalDocumentFullPath, True, Nothing)
        End If
        ' File mode: the backup, page-count update and source delete happen only if at least one
        ' page file was written and all were. From ConvertDocument this runs with storeAsPdf
        ' False, so the page count passed is 0.
        Dim dataForUpdatingEndorsementPage As New Data.dDocuments(connectionstring)
        If whenSuccessDocumentID <> 0 Then
            If saveImageTries = _imagesBuiltFromPdf.Count OrElse storeAsPdf Then
                If debugMode Then DebugLog(_log, "Updating Original Document", d.Serialize)
                dataForUpdatingEndorsementPage.BackupImage(whenSuccessDocumentID, whenSuccessSourceTableID, whenSuccessDocumentExtension)
                dataForUpdatingEndorsementPage.UpdatetblCaseDocketPageCount(whenSuccessSourceTableID, whenSuccessSourceTableName, If(storeAsPdf, _imagesBuiltFromPdf.Count, 0))
                'Everything worked fine and we have all the images in the database.
                Try
                    ' Any error from the delete request is ignored, leaving the saved pages and
                    ' records in place.
                    If deleteSourceFile Then
                        If debugMode Then DebugLog(_log, "Deleting Original from File", d.Serialize)
                        DeleteFilesWhenAvailable.DeleteFile(originalDocumentFullPath, True, Nothing)
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        ' Logged only in debug mode, where the stopwatch was created.
        If Not IsNothing(first) Then
            first.Stop()
            Dim _log_m = $"Total time to save images and update db was {first.Elapsed.ToString}ms. "
            _log_m += Environment.NewLine
            DebugLog(_log, _log_m, String.Empty)
            RaiseEvent WriteLogEntry(0, _log_m, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Gets all the images and converts to a byte array, then can remove appropriate endorsements from those images that are not the target
    ''' </summary>
    ''' <param name="target">Target cDocument</param>
    ''' <param name="allDocuments">List of cDocuments to process</param>
    ''' <param name="endorsements"> All endorsements that can be applied to the list of cDocuments to convert to tiff</param>
    ''' <param name="original"></param>
    ''' <param name="storeaspdf"></param>
    ''' <returns>A list of tiff img byte array</returns>
    ''' <remarks></remarks>
    Private Function GetTiffBytesWithoutEndorsements(ByVal target As Common.cDocument, ByVal allDocuments As List(Of Common.cDocument), ByVal endorsements As Dictionary(Of Integer, List(Of cDocumentEndorsement)), ByVal original As Boolean, ByVal storeaspdf As Boolean, ByVal Log As String, ByVal debugMode As Boolean) As List(Of Byte())

        ' Reads every page file in parallel; original picks the original-document path where one
        ' is set. A missing file, a read error, or a PDF that is not a citation while storeaspdf
        ' is off sets ProcessingError on that document.
        Parallel.ForEach(allDocuments, Sub(document As Common.cDocument)
                                           Dim path As String = If(original AndAlso Not String.IsNullOrWhiteSpace(document.OriginalDocumentPath), document.OriginalDocumentFullPath, document.DocumentFullPath)
                                           Try
                                               If Not String.IsNullOrWhiteSpace(path) AndAlso File.Exists(path) Then
                                                   document.DocumentImage = File.ReadAllBytes(path)
                                                   document.IsPDF = FENRIZA.Shared.ImageManipulation.PDFHelper.IsPDF(document.DocumentImage)
                                                   If document.IsPDF AndAlso Not document.IsCitation AndAlso Not storeaspdf Then
                                                       RaiseEvent WriteLogEntry(2, $"File is a PDF {path}", document.Serialize)
                                                       If debugMode Then
                                                           RaiseEvent DebugEntry(Log, "GetTiffBytesWithoutEndorsements - File is a PDF")
                                                       End If
                                                       document.ProcessingError = True
                                                   End If
                                               Else
                                                   RaiseEvent WriteLogEntry(2, $"File Does not exist {path}", document.Serialize)
                                                   If debugMode Then
                                                       RaiseEvent DebugEntry(Log, $"GetTiffBytesWithoutEndorsements - File Does not exist {path}")
                                                   End If
                                                   document.ProcessingError = True
                                               End If
                                           Catch ex As Exception
                                               RaiseEvent WriteLogEntry(2, "GetTiffBytesWithoutEndorsements", ex.ToString)
                                               If debugMode Then
                                                   RaiseEvent DebugEntry(Log, $"GetTiffBytesWithoutEndorsements - ERROR : {ex}")
                                               End If
                                               document.ProcessingError = True
                                           End Try
                                       End Sub)

        ' One bad page aborts the whole set: the empty list makes SaveStampedPDF throw for the
        ' main copy or return 0 for the original copy.
        If allDocuments.Any(Function(x) x.ProcessingError) Then
            'If File Does not exist, we should not try to append white space.
            Return New List(Of Byte())
        Else
            Dim docsToApplyEndorsements As List(Of Common.cDocument) = Nothing
            ' In TIFF-output mode PDF pages are left out of stamp removal and of the returned
            ' images.
            If storeaspdf Then
                docsToApplyEndorsements = allDocuments
            Else
                docsToApplyEndorsements = allDocuments.Where(Function(document As Common.cDocument) Not document.IsPDF).ToList
            End If
            ' One stamp helper serves all the parallel iterations.
            Dim annotateStamp As New FENRIZA.Shared.ImageManipulation.AnnotateStamp()
            ' Removes the stamp of each AddWhiteSpace endorsement in list order, which
            ' ConvertTiffToPdf sorts by SequenceNumber.
            Parallel.ForEach(docsToApplyEndorsements, Sub(document As Common.cDocument)
                                                          If endorsements.ContainsKey(document.DocumentID) Then
                                                              For Each cde In endorsements.Item(document.DocumentID)
                                                                  If cde.AddWhiteSpace Then
                                                                      Dim settings = cde.EndorsementSettings
                                                                      If settings.ContainsKey("IsPDF") Then
                                                                          'File just read from disk may be an image file, so set the "IsPDF" key from its extension
                                                                          settings("IsPDF") = String.Equals(document.DocumentExtension, "pdf", StringComparison.CurrentCultureIgnoreCase).ToString()
                                                                      Else
                                                                          settings.Add("IsPDF", String.Equals(document.DocumentExtension, "pdf", StringComparison.CurrentCultureIgnoreCase).ToString())
                                                                      End If
                                                                      document.DocumentImage = annotateStamp.RemoveStamp(document.DocumentImage, settings, Nothing)
                                                                  End If
                                                              Next
                                                          End If
                                                      End Sub)

            ' Ensure these sequence numbers in the cde endorsements match the page number in the list
            Dim page As Integer = 1
            ' Endorsements are moved onto the target record and given 1-based positions in
            ' allDocuments. With storeaspdf only a Page of 0 is filled in; otherwise every page is
            ' set, and PDFs are skipped but still advance the count, so [tif, pdf, tif] puts the
            ' third file's endorsements on page 3.
            If storeaspdf Then
                For Each document In allDocuments
                    If endorsements.ContainsKey(document.DocumentID) Then
                        For Each cde In endorsements.Item(document.DocumentID)
                            cde.DocumentID = target.DocumentID
                            If cde.Page = 0 Then cde.Page = page
                        Next
                    End If
                    page += 1
                Next
            Else
                For Each document In allDocuments
                    If Not document.IsPDF Then
                        If endorsements.ContainsKey(document.DocumentID) Then
                            For Each cde In endorsements.Item(document.DocumentID)
                                cde.DocumentID = target.DocumentID
                                cde.Page = page
                            Next
                        End If
                    End If
                    page += 1
                Next
            End If

            RaiseEvent WriteLogEntry(2, "GetTiffBytesWithoutEndorsements - FINISH", "")
            If debugMode Then
                RaiseEvent DebugEntry(Log, $"GetTiffBytesWithoutEndorsements - FINISH")
            End If

            ' Images come back in allDocuments order, minus PDFs in TIFF-output mode.
            Return (From d In docsToApplyEndorsements Select d.DocumentImage).ToList()

        End If
    End Function

    ''' <summary>
    ''' Splits the PDF into single pages, stamps each with the AddWhiteSpace endorsements aimed at
    ''' its page in SequenceNumber order, and merges them back; AsOrdered keeps the merged pages in
    ''' their original order. With initialPDF the numbering starts after its pages, so a 2-page
    ''' initialPDF makes the first page match Page 3. An empty endorsement list returns the input
    ''' unchanged.
    ''' </summary>
    Private Function AddPdfEndorsements(pdf As Byte(), endorsements As List(Of cDocumentEndorsement), dal As Data.dDocuments, original As Boolean, Optional initialPDF As Byte() = Nothing) As Byte()
        If endorsements.Count = 0 Then Return pdf
        Dim incrementPageCount As Integer = If(initialPDF Is Nothing, 1, FENRIZA.Shared.ImageManipulation.PDFHelper.GetPageCount(initialPDF) + 1)

        Dim annotateStamp = New FENRIZA.Shared.ImageManipulation.AnnotateStamp()
        pdf = FENRIZA.Shared.ImageManipulation.PDFHelper.MergePDFPages(FENRIZA.Shared.ImageManipulation.PDFHelper.SplitPDFPages(pdf).AsParallel.AsOrdered.Select(
            Function(singlePage As Byte(), index As Integer)
                For Each cde In (From x In endorsements Where x.AddWhiteSpace AndAlso x.Page = index + incrementPageCount Order By x.SequenceNumber)
                    Dim settings = cde.EndorsementSettings
                    If Not settings.ContainsKey("IsPDF") Then
                        ' Each page is a one-page PDF at this point, so the stamp always targets
                        ' PDF page 1.
                        settings.Add("IsPDF", CStr(True))
                    Else
                        settings("IsPDF") = "True"
                    End If
                    If Not settings.ContainsKey("PDFPage") Then
                        settings.Add("PDFPage", CStr(1))
                    Else
                        settings("PDFPage") = CStr(1)
                    End If
                    singlePage = annotateStamp.Stamp(singlePage, settings)
                Next
                Return singlePage
            End Function).ToList)
        ' Endorsement pages are saved to the database only for the main copy, not for the original
        ' copy.
        If Not original Then
            dal.UpdateDocumentEndorsementPages(endorsements)
        End If
        Return pdf
    End Function

    ''' <summary>
    ''' Saves a stamped PDF built from the pages of a document
    ''' </summary>
    ''' <param name="target">The document the PDF is saved for</param>
    ''' <returns>Number of total pages after applying the endorsement.</returns>
    Private Function SaveStampedPDF(target As Common.cDocument, allDocuments As List(Of Common.cDocument), groupedEndorsements As Dictionary(Of Integer, List(Of cDocumentEndorsement)), convertEngine As PDF, endorsements As List(Of cDocumentEndorsement), dal As Data.dDocuments, original As Boolean, debugMode As Boolean, log As String, storeAsPdf As Boolean) As Integer
        ' Label for log lines; the method runs once for the stamped copy and, when needed, once
        ' more for the original copy.
        Dim originalLog As String = If(original, " Original ", " Normal ")

        RaiseEvent WriteLogEntry(0, "TIFF to PDF" & originalLog, "Get TIFFs and remove existing endorsements" & vbCrLf & target.Serialize)
        If debugMode Then
            RaiseEvent DebugEntry(log, "TIFF to PDF - " & originalLog & "Get TIFFs and remove existing endorsements" & vbCrLf & target.Serialize)
        End If
        Dim tiffBytes = GetTiffBytesWithoutEndorsements(target, allDocuments, groupedEndorsements, original, storeAsPdf, log, debugMode)
        ' Zero-based positions of the PDF pages, passed to the OCR step.
        Dim pdfSequences As List(Of Integer) = (From d In allDocuments Where d.DocumentExtension.ToLower = "pdf" Select d.PageSequence - 1).ToList

        ' No images: the original copy logs and returns 0, while the main copy throws so
        ' ConvertTiffToPdf lists the document in error and returns 0.
        If tiffBytes.Count = 0 Then
            If original Then
                RaiseEvent WriteLogEntry(2, "TIFF to PDF" & originalLog, "No valid TIFFs to convert" & vbCrLf & target.Serialize)
                Return 0
            Else
                Throw New Exception("No valid TIFFs to convert")
            End If
        Else

            RaiseEvent WriteLogEntry(0, "TIFF to PDF" & originalLog, "Get OCR TIFFs if needed" & vbCrLf & target.Serialize)
            If debugMode Then
                RaiseEvent DebugEntry(log, "TIFF to PDF - " & originalLog & "Get OCR TIFFs if needed" & vbCrLf & target.Serialize)
            End If
            Dim bytes() As Byte
            ' Profile._OCRTiff selects the OCR helper over the plain TIFFToPDF conversion.
            If Profile._OCRTiff Then
                'Convert the tiff into a pdfA file
                bytes = FENRIZA.Shared.ImageManipulation.OCR.OCRTiffs(tiffBytes, False, pdfSequences)
            Else
                bytes = convertEngine.TIFFToPDF(tiffBytes)
            End If

            RaiseEvent WriteLogEntry(0, "TIFF to PDF" & originalLog, "Apply PDF Endorsements" & vbCrLf & target.Serialize)
            If debugMode Then
                RaiseEvent DebugEntry(log, "TIFF to PDF -" & originalLog & "Apply PDF Endorsements" & vbCrLf & target.Serialize)
            End If
            ' A citation PDF target passes its own bytes, so endorsement page numbers start after
            ' its pages.
            If target.IsCitation AndAlso target.IsPDF Then
                bytes = AddPdfEndorsements(bytes, endorsements, dal, original, target.DocumentImage)
            Else
                bytes = AddPdfEndorsements(bytes, endorsements, dal, original)
            End If

            RaiseEvent WriteLogEntry(0, "TIFF to PDF" & originalLog, "Save TIFFs to disk" & vbCrLf & target.Serialize)
            If debugMode Then
                RaiseEvent DebugEntry(log, "TIFF to PDF -" & originalLog & "Save TIFFs to disk" & vbCrLf & target.Serialize)
            End If
            ' The original copy goes to OriginalDocumentFullPath; if that is unset it is derived
            ' by prefixing the file name with ORIGINAL on the same share, e.g. docs\12.tif becomes
            ' docs\ORIGINAL12.tif and is written as docs\ORIGINAL12.pdf.
            If original Then
                If String.IsNullOrWhiteSpace(target.OriginalDocumentPath) Then
                    target.OriginalDocumentPath = AppendFileName(target.DocumentPath, "ORIGINAL")
                    target.OriginalDocumentShare = target.DocumentShare
                End If
                File.WriteAllBytes(ReplaceExtension(target.OriginalDocumentFullPath, ".pdf"), bytes)
            Else
                File.WriteAllBytes(ReplaceExtension(target.DocumentFullPath, ".pdf"), bytes)
            End If


            ' The target must end up as page 1: the document that held page 1 takes the target's
            ' old number, in memory and in the database. Example: target at 3 and page A at 1
            ' become 1 and 3. On the second call the target is already 1 and nothing changes.
            If target IsNot Nothing AndAlso target.PageSequence <> 1 Then
                Dim swap As Integer = target.PageSequence
                Dim docWithPageSeqNum = allDocuments.Where(Function(x) x.PageSequence = 1).FirstOrDefault()
                If docWithPageSeqNum IsNot Nothing Then
                    ' swap doc page sequence numbers
                    docWithPageSeqNum.PageSequence = swap
                    dal.UpdatetblDocumentPageSequence(docWithPageSeqNum.DocumentID, swap)
                End If
                ' update page sequence number
                target.PageSequence = 1
                dal.UpdatetblDocumentPageSequence(target.DocumentID, target.PageSequence)
            End If

            ' Returns the page count of the bytes just written.
            Return FENRIZA.Shared.ImageManipulation.PDFHelper.GetPageCount(bytes)

        End If
    End Function

    ''' <summary>
    ''' Swaps the extension by string replacement: a\b.tif with .pdf gives a\b.pdf, and with _a.pdf
    ''' gives a\b_a.pdf. A path without an extension gets .pdf appended, whatever newExt is.
    ''' </summary>
    Public Shared Function ReplaceExtension(ByVal filePath As String, ByVal newExt As String)
        Dim ext = Path.GetExtension(filePath)
        If Not String.IsNullOrWhiteSpace(ext) Then
            Return filePath.Replace(ext, newExt)
        Else
            Return filePath + ".pdf"
        End If
    End Function

    ''' <summary>
    ''' Prefixes the file name: a\b.tif with ORIGINAL gives a\ORIGINALb.tif. A path with no file
    ''' name part gets ORIGINAL.pdf appended, whatever newFileName is.
    ''' </summary>
    Private Function AppendFileName(ByVal filePath As String, ByVal newFileName As String)
        Dim fileName As String = Path.GetFileName(filePath)
        If Not String.IsNullOrWhiteSpace(fileName) Then
            Return filePath.Replace(fileName, newFileName + fileName)
        Else
            Return filePath + "ORIGINAL.pdf"
        End If
    End Function

    ''' <summary>
    ''' Merges every page record of the document's source into one PDF saved under the chosen page's
    ''' record, then removes the other page records and, if asked, the old page files. Returns 1 on
    ''' success and also on database errors after listing all pages in error, and 0 when the PDF has
    ''' no pages or an exception occurs; ConvertDocument does not use the value.
    ''' </summary>
    Private Function ConvertTiffToPdf(ByVal connectionstring As String, ByVal d As Common.cDocument, ByVal deleteSourceFile As Boolean, ByVal debugMode As Boolean, ByVal _log As String, storeAsPdf As Boolean) As Integer
        Try
            RaiseEvent WriteLogEntry(0, "TIFF to PDF", "START" & vbCrLf & d.Serialize)

            Dim timer As Stopwatch = Nothing

            Dim pdfMaker As New PDF(TempFilePath)
            If debugMode Then
                timer = Stopwatch.StartNew()
                DebugLog(_log, "TIFF to PDF START", d.Serialize)
                DebugImage(d.DocumentFullPath, d.DocumentPath, _log.Substring(0, _log.LastIndexOf("\")))
            End If

            RaiseEvent WriteLogEntry(0, "TIFF to PDF", "Get Documents and Endorsements" & vbCrLf & d.Serialize)
            If debugMode Then
                RaiseEvent DebugEntry(_log, "TIFF to PDF - Get Documents and Endorsements" & vbCrLf & d.Serialize)
            End If
            Dim dData As New Data.dDocuments(connectionstring)
            ' All page records of the same source, ordered by PageSequence so the PDF page order
            ' follows it.
            Dim fullDocuments As List(Of Common.cDocument) = dData.GetOtherPageDocuments(d.SourceTableID, d.SourceTableName).OrderBy(Function(x) x.PageSequence).ToList
            Dim fullEndorsements As List(Of cDocumentEndorsement) = dData.GetDocumentEndorsements((From doc In fullDocuments Select doc.DocumentID).ToList)

            ' Endorsements keyed by DocumentID, each list in SequenceNumber order.
            Dim groupedEndorsements = fullEndorsements.GroupBy(Function(x) x.DocumentID).ToDictionary(Function(x) x.Key, Function(x) (From cde As cDocumentEndorsement In x Order By cde.SequenceNumber).ToList)

            ' True when any page is a citation stored as PDF; then only a PDF page may carry the
            ' result.
            Dim storeWithCitation As Boolean = fullDocuments.Any(Function(doc)
                                                                     Return If(doc.IsCitation, doc.DocumentExtension?.Equals("PDF", StringComparison.CurrentCultureIgnoreCase), False)
                                                                 End Function)

            'at least one valid document must be supplied to continue
            Dim paramDocumentWithEndorsements As Common.cDocument = fullDocuments.FirstOrDefault(Function(x) IsCitationPDFOrNot(x, storeWithCitation) AndAlso IsValidPath(x.DocumentFullPath))

            ' No page exists on disk, or no PDF page does in citation mode: every page is listed
            ' in error and 1 is returned.
            If paramDocumentWithEndorsements Is Nothing Then
                RaiseEvent WriteLogEntry(0, "TIFF to PDF", "No valid document available (all pages either contain no image or do not exist)" & vbCrLf & d.Serialize)
                DebugLog(_log, "No valid document available (all pages either contain no image or do not exist)", d.Serialize)

                For Each doc In fullDocuments
                    ManageDocumentsInError.Add(doc.DocumentID, doc.DocumentFullPath)
                Next

                Return 1
            End If

            'Saves a pdf with endorsements appended and stamped to the first document in the first list
            Dim originalPages = SaveStampedPDF(paramDocumentWithEndorsements, fullDocuments, groupedEndorsements, pdfMaker, fullEndorsements, dData, False, debugMode, _log, storeAsPdf)

            ' The original copy is made when any page's original extension is tif, and the kept
            ' record is then pointed at that original PDF.
            If originalPages > 0 Then
                'Saves a pdf with original file appended to disk, no endorsements
                If fullDocuments.Any(Function(doc)
                                         Return doc.OriginalDocumentExtension?.Equals("tif", StringComparison.CurrentCultureIgnoreCase)
                                     End Function) And fullDocuments.Any(Function(x) Not String.IsNullOrWhiteSpace("tif")) Then
                    SaveStampedPDF(paramDocumentWithEndorsements, fullDocuments, groupedEndorsements, pdfMaker, fullEndorsements, dData, True, debugMode, _log, storeAsPdf)
                    dData.ChangeOriginalImageInformation(paramDocumentWithEndorsements.DocumentID, paramDocumentWithEndorsements.OriginalDocumentShare, ReplaceExtension(paramDocumentWithEndorsements.OriginalDocumentPath, ".pdf"), "PDF")
                End If

                RaiseEvent WriteLogEntry(0, "TIFF to PDF", "Update document extensions" & vbCrLf & d.Serialize)
                If debugMode Then
                    RaiseEvent DebugEntry(_log, "TIFF to PDF - Update document extensions" & vbCrLf & d.Serialize)
                End If
                ' Hidden pages are stored by 1-based position, e.g. hidden second and fourth pages
                ' give "2,4".
                Dim hiddenPages As New List(Of Integer)
                'find the index numbers of hidden pages.
                For index As Integer = 1 To fullDocuments.Count
                    If (fullDocuments.Item(index - 1).HidePage) Then
                        hiddenPages.Add(index)
                    End If
                Next
                ' Marks the kept record as a PDF with the new path and page count; the OCR flag
                ' follows Profile._OCRTiff.
                Dim zError As String = dData.ChangeImageInformation(paramDocumentWithEndorsements.DocumentID, ReplaceExtension(paramDocumentWithEndorsements.DocumentPath, ".pdf"), "PDF", "PDFA", Profile._OCRTiff, originalPages, String.Join(",", hiddenPages))
                If Not String.IsNullOrWhiteSpace(zError) Then
                    DebugLog(_log, zError, d.Serialize)
                    For Each doc In fullDocuments
                        ManageDocumentsInError.Add(doc.DocumentID, doc.DocumentFullPath)
                    Next
                    Return 1
                Else

                    RaiseEvent WriteLogEntry(0, "TIFF to PDF", "Handle all document extensions" & vbCrLf & d.Serialize)
                    If debugMode Then
                        RaiseEvent DebugEntry(_log, "TIFF to PDF - Handle all document extensions" & vbCrLf & d.Serialize)
                    End If
                    ' The other page records are removed only after the kept record was updated,
                    ' and the docket page count is then set to 1.
                    zError = dData.DeleteOtherPageDocuments(paramDocumentWithEndorsements.SourceTableID, paramDocumentWithEndorsements.SourceTableName, paramDocumentWithEndorsements.DocumentID)
                    If Not String.IsNullOrWhiteSpace(zError) Then
                        DebugLog(_log, zError, d.Serialize)
                        For Each doc In fullDocuments
                            ManageDocumentsInError.Add(doc.DocumentID, doc.DocumentFullPath)
                        Next
                        Return 1
                    Else
                        dData.UpdatetblCaseDocketPageCount(paramDocumentWithEndorsements.SourceTableID, paramDocumentWithEndorsements.SourceTableName, 1)
                    End If

                    ' Each page's file is queued for deletion at the path loaded at the start of
                    ' this method.
                    If deleteSourceFile Then
                        For Each cDoc In fullDocuments
                            DeleteFilesWhenAvailable.DeleteFile(cDoc.DocumentFullPath, True, Nothing) 'remove old document. Don't want to have two versions of the document floating around.
                        Next
                    End If

                    RaiseEvent WriteLogEntry(0, "TIFF to PDF", "FINISH" & vbCrLf & d.Serialize)
                    If debugMode Then
                        DebugLog(_log, "CONVERT to PDF - FINISH ", "Pages: " & _imagesBuiltFromPdf.Count.ToString & vbCrLf & d.Serialize)
                        If Not IsNothing(timer) Then
                            timer.Stop()
                            Dim logMessage = $"Total time to convert was {timer.Elapsed.ToString}ms. (TIFF->PDF) "
                            logMessage += Environment.NewLine
                            DebugLog(_log, logMessage, String.Empty)
                            RaiseEvent WriteLogEntry(0, logMessage, String.Empty)
                        End If
                    End If
                End If
            Else
                Return 0
            End If


        Catch ex As Exception
            ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
            RaiseEvent WriteLogEntry(2, "ConvertTiffToPdf", ex.ToString & vbCrLf & d.Serialize)
            Return 0
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' True for a non-blank path to an existing file.
    ''' </summary>
    Private Shared Function IsValidPath(path As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(path) AndAlso File.Exists(path)
    End Function

    ''' <summary>
    ''' Passes every document when citation mode is off; in citation mode only a PDF extension
    ''' passes.
    ''' </summary>
    Private Shared Function IsCitationPDFOrNot(doc As Common.cDocument, checkForCitationPDF As Boolean) As Boolean
        Return (checkForCitationPDF AndAlso doc.DocumentExtension.Equals("PDF", StringComparison.CurrentCultureIgnoreCase)) OrElse Not checkForCitationPDF
    End Function

    ''' <summary>
    ''' Hands the file to BackGroundThreadForMsWord.ProcessWork and reports any error text it
    ''' returns; an error containing the ERR_Password_Protected marker also sets the record's
    ''' extension to that marker. Returns 1 whether or not an error came back; failures are recorded
    ''' in ManageDocumentsInError.
    ''' </summary>
    Private Function ConvertDocToPDF(ByVal connectionstring As String, ByVal d As Common.cDocument, ByVal deleteSourceFile As Boolean, ByVal debugMode As Boolean, ByVal _log As String) As Integer
        If debugMode Then DebugImage(d.DocumentFullPath, d.DocumentPath, _log.Substring(0, _log.LastIndexOf("\")))
        DebugLog(_log, "MS Word Doc " & d.DocumentFullPath & " converting in main thread.", d.Serialize)

        Dim zError As String = BackGroundThreadForMsWord.ProcessWork(d.DocumentID, d.DocumentFullPath, d.DocumentPath, connectionstring, deleteSourceFile)
        If zError <> String.Empty Then
            RaiseEvent WriteLogEntry(2, "Error Converting Word to PDF", zError & vbCrLf & d.Serialize)
            ManageDocumentsInError.Add(d.DocumentID, d.DocumentFullPath)
            If zError.Contains(Data.dDocuments.ERR_Password_Protected) Then
                DebugLog(_log, "File marked ERR_Password_Protected", String.Empty)
                Dim dData As New Data.dDocuments(connectionstring)
                dData.ChangeDocumentExtension(d.DocumentID, Data.dDocuments.ERR_Password_Protected)
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Renders the PDF into _imagesBuiltFromPdf. The contrast-adjusted copy is used only if its
    ''' file exists and is removed afterwards. The source is left for ProcessConvertedTiffs to
    ''' delete once every page is saved.
    ''' </summary>
    Private Function ConvertPdfToTiff(d As Common.cDocument, deleteSourceFile As Boolean, debugMode As Boolean, ByRef fileMayBeCorrupt As Boolean, _log As String, originalDocumentFullPath As String) As Boolean
        Dim timer As Stopwatch = Nothing
        Dim pdfMaker As New PDF(TempFilePath)

        If debugMode Then
            timer = Stopwatch.StartNew()
            DebugLog(_log, "PDF to TIFF START", d.Serialize)
            DebugImage(d.DocumentFullPath, d.DocumentPath, _log.Substring(0, _log.LastIndexOf("\")))
        End If

        'convert multipage pdf into independent TIFF files.
        Dim tempPdfFileProcessed As String = String.Empty
        ' Starts as the source; it is replaced by the contrast-adjusted file only if that file was
        ' produced.
        Dim tempPdfFileToProcess = d.DocumentFullPath

        'If a tiff is not processed good enough by abc, try to increase the contrast
        If Profile._IncreasePdfContrast Then
            tempPdfFileProcessed = pdfMaker.IncreasePdfContrast(tempPdfFileToProcess)
            If IO.File.Exists(tempPdfFileProcessed) Then
                tempPdfFileToProcess = tempPdfFileProcessed
            End If
        End If

        ' Replaces the per-thread list with the rendered pages; renderer choice, core count and
        ' colour depth come from Profile, and fileMayBeCorrupt is handed on with the call.
        _imagesBuiltFromPdf = pdfMaker.ToTIFF_Parallel(tempPdfFileToProcess, Profile._CPU_CoresToUse, Profile._UseAsposeNotAbcPdfToConvert_PDF_to_Tif, Profile._UseAcrobatToConvert_PDF_to_Tif, Profile._ColorBitsPerChannel, fileMayBeCorrupt)

        ' Removes the contrast-adjusted copy; with contrast adjustment off the name passed is
        ' empty.
        DeleteFilesWhenAvailable.DeleteFile(tempPdfFileProcessed, True, Nothing)
        RaiseEvent WriteLogEntry(0, "PDF to TIFF", "FINISH" & vbCrLf & d.Serialize)

        If debugMode Then
            DebugLog(_log, "CONVERT to TIFF - FINISH ", "Pages: " & _imagesBuiltFromPdf.Count.ToString & vbCrLf & d.Serialize)
            If Not IsNothing(timer) Then
                timer.Stop()
                Dim logMessage = $"Total time to convert was {timer.Elapsed.ToString}ms. (PDF->TIFF) "
                logMessage += Environment.NewLine
                DebugLog(_log, logMessage, String.Empty)
                RaiseEvent WriteLogEntry(0, logMessage, String.Empty)
            End If
        End If
        ' fileMayBeCorrupt is ByRef to ConvertDocument's flag, so that catch sees any change made
        ' here even if rendering throws.
        Return fileMayBeCorrupt
    End Function
    ''' <summary>
    ''' Asks the database for the output share and path of a new page record, and retries with a new
    ''' ID while that file already exists. Under the bratador rule a clash is resolved by renaming
    ''' instead. Otherwise a clash whose path does not contain the ID records the source as never
    ''' processable and throws, aborting the document. When it returns, the result is True.
    ''' </summary>
    Private Function GetDocumentPathAndShare(ByVal doc As Common.cDocument, ByRef idOfNextDocument As Integer, ByVal dSourceDocument As Common.cDocument, page As Integer, connectionstring As String) As Boolean
        Dim isSuccesful As Boolean = True
        Dim NewShare As String = String.Empty
        Dim newPath As String = String.Empty
        Do
            isSuccesful = True
            Dim dData As New Data.dDocuments(connectionstring)
            dData.ModifyFileOutputPath(Profile._UseStoreProcedureForName, idOfNextDocument, dSourceDocument, page, NewShare, newPath)
            doc.DocumentPath = newPath
            doc.DocumentShare = NewShare
            If File.Exists(doc.DocumentFullPath) Then
                isSuccesful = False
                ' Under the bratador rule a clash is settled by renaming, so the ID is kept and the
                ' loop ends.
                If Profile._FileNamingRules = "bratador" Then
                    ' new naming logic
                    isSuccesful = True
                    doc.DocumentPath = BratadorNameingRules(doc.DocumentShare, doc.DocumentPath)
                Else
                    ' A path that does not contain the ID is treated as one that a new ID would
                    ' not change.
                    If Not doc.DocumentFullPath.Contains(idOfNextDocument.ToString) Then
                        Dim v = New DicValue
                        v._documentId = dSourceDocument.DocumentID
                        v._PathAndFile = IO.Path.Combine(NewShare, newPath)
                        v._counter = Integer.MaxValue
                        ManageDocumentsInError._docsThatCanNotBeProcessedEver.Add(v._documentId, v)
                        Throw New Exception("Error" + doc.DocumentFullPath + " already exist and standard naming rules do not apply.")
                    End If
                End If
            End If
            ' Example: a path for 5012 already exists, so the record takes 5013 and a path is
            ' requested again.
            If Not isSuccesful Then
                Dim dDataA As New Data.dDocuments(connectionstring)
                idOfNextDocument = dDataA.GetNextDocumentID
                doc.DocumentID = idOfNextDocument
            End If
        Loop While Not isSuccesful
        Return isSuccesful
    End Function
#End Region

#Region "Debugging Methods"

    ''' <summary>
    ''' Raises DebugEntry with a header line (arrow, date, time and title), two blank lines, the
    ''' entry and a trailing newline; an empty logFile means debugging is off and nothing is raised.
    ''' </summary>
    Private Sub DebugLog(ByVal logFile As String, ByVal title As String, ByVal entry As String)
        If Not String.IsNullOrEmpty(logFile) Then
            RaiseEvent DebugEntry(logFile, String.Join(Environment.NewLine, _
                                                        "----->  " & DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & "  --- " & title, _
                                                        "", _
                                                        "", _
                                                        entry, _
                                                        ""))
        End If
    End Sub

    'Copy the file to the debug destination
    Private Sub DebugImage(ByVal sourceFile As String, ByVal fileName As String, ByVal destination As String)
        ' Creates the sub-folders of the relative fileName under destination so the copy keeps the
        ' document's folder layout.
        If fileName.Contains("\") Then
            Dim newdirectory As String = destination + "\" + fileName.Substring(0, fileName.LastIndexOf("\"))
            If Not Directory.Exists(newdirectory) Then
                Directory.CreateDirectory(newdirectory)
            End If
        End If
        Try
            ' Overwrites an earlier copy; any failure is rethrown as a permissions message that
            ' keeps the first message's text.
            File.Copy(sourceFile, destination + "\" + fileName, True)
        Catch ex As Exception
            Throw New Exception("Permisions error.  Verify local map drive. " + ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Finds a free file name by raising the number before the last hyphen while keeping its width
    ''' and the suffix from the hyphen on. Example: \0042-05.tif tries 0043-05.tif, then
    ''' 0044-05.tif, and so on; the result has the share removed and a leading backslash if the
    ''' input had one. A number part that does not parse counts as 0, so the tries start at 1.
    ''' </summary>
    Private Function BratadorNameingRules(ByVal DocumentShare As String, ByVal DocumentPath As String) As String
        Dim zTempFileName As String = "tempFileName.???"
        Dim isSuccesful As Boolean = False
        Dim kSlashAtBegining As Boolean = False
        If DocumentPath.StartsWith("\") Then kSlashAtBegining = True
        Dim zTempFullPath As String = Path.Combine(DocumentShare, DocumentPath)
        Dim zFile As String = Path.GetFileName(zTempFullPath)
        Dim ZFileSuffix As String = "-00.???"
        Dim zSequenceNumber As Integer = 1
        Dim indexPoint As Integer = zFile.LastIndexOf("-")
        If indexPoint > -1 Then
            ZFileSuffix = zFile.Substring(indexPoint)
            zFile = zFile.Substring(0, zFile.Length - ZFileSuffix.Length)
        End If
        Dim i As Integer = 0
        Do
            ' Parsed again on each pass, so the candidates are the original number plus 1, plus 2
            ' and so on.
            Integer.TryParse(zFile, zSequenceNumber)
            zSequenceNumber += i + 1
            Dim zSeq As String = zSequenceNumber.ToString
            ' Left-pads with zeros to the width of the original number, e.g. 0042 plus 1 gives
            ' 0043.
            Do While zSeq.Length < zFile.Length
                zSeq = "0" & zSeq
            Loop
            Dim zTryTest As String = Path.Combine(Path.GetDirectoryName(zTempFullPath), zSeq + ZFileSuffix)
            If Not File.Exists(zTryTest) Then
                isSuccesful = True
                ' Removes the share so the result is relative, like DocumentPath.
                zTryTest = zTryTest.Replace(DocumentShare, String.Empty)
                If Not zTryTest.StartsWith("\") Then
                    If kSlashAtBegining Then
                        zTryTest = "\" & zTryTest
                    End If
                End If
                zTempFileName = zTryTest
            End If
            i += 1
        Loop While Not isSuccesful
        Return zTempFileName
    End Function

#Region "Events"
    ''' <summary>
    ''' Passed to DeleteFilesWhenAvailable.DeleteFilesList as its message callback; the sender's
    ''' text is logged under Conversion.
    ''' </summary>
    Public Sub MessageWrapper(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent WriteLogEntry(0, "Conversion", sender.ToString)
    End Sub
#End Region

End Class
End Namespace
