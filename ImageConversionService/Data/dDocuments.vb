' Reads and changes rows of tblDocument and a few related tables through Dapper and SqlClient,
' opening a new SqlConnection for each call, so no connection or transaction is shared between
' methods. GetDocuments selects a batch of pdf or docf rows, from the fixed query or from the
' select text in Profile, and turns them into cDocument objects. Other methods count TIF rows to
' hand out page numbers, ask a stored procedure for a TIF's share and file name, save rows and
' shift later TIF page numbers. Apart from DeleteImage, rows leave the default selection by having
' SourceTableID negated or DocumentExtension altered rather than being deleted.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports ImageConversionService.Common

Namespace Data
Public Class dDocuments
    Public Const ERR_Corrupt As String = "ERR_Corrupt"
    Public Const ERR_NotFound As String = "ERR_NotFound"
    Public Const ERR_0_LEN As String = "ERR_0_Len"
    Public Const ERR_Password_Protected As String = "ERR_Password_Protected"
    ''' <summary>
    ''' Set once by the constructor. Query and ExecuteQuery open a fresh connection with it on every
    ''' call.
    ''' </summary>
    Public ReadOnly _connectionString As String
	''' <summary>
	''' Default batch: up to 200 rows in DocumentID order, each with a positive SourceTableId, a pdf
	''' or docf extension and a .pdf or .doc path, and not from tbleFileDocument. NOLOCK lets the
	''' read see uncommitted changes from other workers, so a row that another process is converting
	''' can still be returned.
	''' </summary>
	Const _getImages As String = "SELECT TOP(200) tblDocument.DocumentID, tblDocument.SourceTableID, tblDocument.SourceTableName, tblDocument.DocumentShare, tblDocument.DocumentPath, tblDocument.DocumentExtension, tblDocument.DocumentImage, tblDocument.DocumentSequence, tblDocument.PageSequence, tblDocument.OriginalDocumentShare, tblDocument.OriginalDocumentPath, tblDocument.OriginalDocumentExtension, tblDocument.OriginalDocumentImage, tblDocument.CreateDate, tblDocument.CreateByUserID, tblDocument.ModifyByUserID, tblDocument.ModifyDate FROM tblDocument WITH (NOLOCK) WHERE tblDocument.SourceTableId > 0 AND tblDocument.DocumentExtension IN ('pdf', 'docf') AND (tblDocument.DocumentPath LIKE '%.pdf%' OR tblDocument.DocumentPath LIKE '%.doc%') AND tblDocument.SourceTableName <> 'tbleFileDocument' ORDER BY tblDocument.DocumentID;"

    Const _insert As String = "INSERT INTO tblDocument ([SourceTableName] ,[SourceTableID], [DocumentShare], [DocumentPath], [DocumentExtension], [DocumentImage],[DocumentSequence] ,[PageSequence] ,[OriginalDocumentShare] ,[OriginalDocumentPath] ,[OriginalDocumentExtension] ,[OriginalDocumentImage] ,[eRecordID] ,[CreateByUserID] ,[CreateDate] ,[ModifyByUserID] ,[ModifyDate])VALUES (@SourceTableName ,@SourceTableID ,@DocumentShare ,@DocumentPath ,@DocumentExtension ,@DocumentImage ,@DocumentSequence ,@PageSequence ,@OriginalDocumentShare ,@OriginalDocumentPath ,@OriginalDocumentExtension ,@OriginalDocumentImage ,@eRecordID ,@CreateByUserID ,@CreateDate ,@ModifyByUserID ,@ModifyDate)"
	Const _delete As String = "DELETE FROM tblDocument WHERE DocumentID = @DocumentID"

	Const _update As String = "UPDATE tblDocument SET [SourceTableName] = @SourceTableName,[SourceTableID] = @SourceTableID,[DocumentShare] = @DocumentShare,[DocumentPath] = @DocumentPath,[DocumentExtension] = @DocumentExtension,[DocumentImage] = @DocumentImage,[DocumentSequence] = @DocumentSequence,[PageSequence] = @PageSequence,[OriginalDocumentShare] = @OriginalDocumentShare,[OriginalDocumentPath] = @OriginalDocumentPath,[OriginalDocumentExtension] = @OriginalDocumentExtension,[OriginalDocumentImage] = @OriginalDocumentImage,[eRecordID] = @eRecordID,[CreateByUserID] = @CreateByUserID,[CreateDate] = @CreateDate,[ModifyByUserID] = @ModifyByUserID,[ModifyDate] = @ModifyDate WHERE DocumentID = @DocumentID"


	Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    ''' <summary>
    ''' Dapper opens the closed connection itself and, buffering by default, reads all rows before
    ''' the Using disposes it, so the returned list is complete. The 600-second timeout applies only
    ''' here; ExecuteQuery keeps the default.
    ''' </summary>
    Private Function Query(Of R)(ByVal q As String, Optional ByVal params As Object = Nothing) As List(Of R)
        Using c As New SqlConnection(_connectionString)
            Return c.Query(Of R)(q, params, commandTimeout:=600)
        End Using
    End Function

    ''' <summary>
    ''' Returns the affected-row count, which callers compare against 0 or 1. Passing
    ''' CommandType.StoredProcedure makes the query text the procedure name, as ModifyFileOutputPath
    ''' does.
    ''' </summary>
    Private Function ExecuteQuery(query As String, Optional params As Object = Nothing, Optional commandType As CommandType? = Nothing) As Integer
        Using c As New SqlConnection(_connectionString)
            Return c.Execute(query, params, commandType:=commandType)
        End Using
    End Function

    ''' <summary>
    ''' Works only from the custom select in Profile and replaces its {EXCLUDE} token with a NOT IN
    ''' filter. Example: ids 4 and 9 give ' AND DocumentID NOT IN (4,9) ', an empty list removes the
    ''' token, and select text without the token ignores the ids.
    ''' </summary>
    Public Function GetDocuments(ids As List(Of Integer)) As List(Of cDocument)
        Dim sQry As String = Profile._CustomSelectStatementForQry
        Dim excluded As String = If(ids.Count > 0, $" AND DocumentID NOT IN ({String.Join(",", ids)}) ", "")
        Return Query(Of cDocument)(sQry.Replace("{EXCLUDE}", excluded))
    End Function
    ''' <summary>
    ''' Falls back to the fixed 200-row query when no custom select is set. DataReaderToDocuments
    ''' reads the rows by column name, so a custom select must return every column that method
    ''' reads.
    ''' </summary>
    Public Function GetDocuments() As cDocuments
        Dim qry As String = _getImages
        If Profile._CustomSelectStatementForQry <> String.Empty Then
            qry = Profile._CustomSelectStatementForQry

        End If
        Using cmd As New SqlCommand(qry), connection As New SqlConnection(_connectionString)
            cmd.Connection = connection
            cmd.Connection.Open()
            ' CloseConnection ties the connection to the reader, and the Using closes it too when
            ' ExecuteReader throws. Exit Function still runs both End Using blocks.
            Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                GetDocuments = DataReaderToDocuments(dr)
                Exit Function
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when at least one row was removed. An unknown ID gives False.
    ''' </summary>
    Public Function DeleteImage(id As Integer) As Boolean
        Return ExecuteQuery(_delete, New With {.DocumentID = id}) > 0
    End Function

    ''' <summary>
    ''' Hides a row instead of deleting it. Example: sourceID 57 and 'pdf' store -57 and '*pdf', and
    ''' -57 also stores -57 because of Math.Abs. Both changes drop the row from the default
    ''' selection, which needs a positive ID and an exact pdf or docf extension.
    ''' </summary>
    Public Function BackupImage(id As Integer, sourceID As Integer, extension As String) As Boolean
        Dim sql As String = "Update tblDocument set SourceTableID = @SourceTableID, DocumentExtension = @DocumentExtension where DocumentID = @DocumentID"
        Dim negatedSourceID As Integer = Math.Abs(sourceID) * -1
        Dim ext As String = $"*{extension}"
        Return ExecuteQuery(sql, New With {.DocumentID = id, .SourceTableID = negatedSourceID, .DocumentExtension = ext}) > 0
    End Function
    ''' <summary>
    ''' Acts only for tblCaseDocket, matched case-insensitively; for any other source table it
    ''' returns without touching the database. The page count goes into DocumentCount of the docket
    ''' row whose CaseDocketID is sourceTableId.
    ''' </summary>
    Public Sub UpdatetblCaseDocketPageCount(sourceTableId As Integer, sourceTableName As String, pageCount As Integer)
        If Not String.Equals(sourceTableName, "tblCaseDocket", StringComparison.CurrentCultureIgnoreCase) Then
            Return
        End If
        Dim q As String = $"UPDATE tblCasedocket SET DocumentCount={pageCount} WHERE(CaseDocketID = {sourceTableId}) "
        ExecuteQuery(q)

    End Sub
    Public Sub UpdatetblDocumentPageSequence(documentId As Integer, pageSequence As Integer)
        Dim q As String = $"UPDATE tblDocument SET PageSequence = {pageSequence} WHERE DocumentID = {documentId} "
        ExecuteQuery(q)
    End Sub

    Public Sub ResequencePageNumbers(newTiffCount As Integer, pdfDocument As cDocument)
        'In Case this is a re-process. Then We need to understand that many Tifs may have already been created.
        'Reset then Page Numbers.
        If HowManyTifFilesExist(pdfDocument.SourceTableID, pdfDocument.SourceTableName) = 0 Then Exit Sub
        Dim lstSqlUpdates As New List(Of String)

        Dim pageSeqenceSort As Integer = pdfDocument.PageSequence
        Try

            ' Finds TIF rows of the same source and DocumentSequence whose page number is at or
            ' after the PDF's, in page order. ABS lets a negated DocumentSequence still match its
            ' positive TIF rows.
            Dim othersInTiff As IEnumerable(Of cDocument) = Query(Of cDocument)(
                                        "Select documentid, Pagesequence from tblDocument WITH(NOLOCK)" &
                                        " where SourcetableId = @SourceTableID" &
                                        " AND SourceTableName = @SourcetableName" &
                                        " AND DocumentSequence = ABS(@DocumentSequence)" &
                                        " AND Pagesequence >= @PageSequence" &
                                        " AND DocumentExtension = 'tif'" &
                                        " order by documentsequence, pagesequence",
                                        New With {
                                    .SourceTableID = pdfDocument.SourceTableID,
                                    .SourceTableName = pdfDocument.SourceTableName,
                                    .DocumentSequence = pdfDocument.DocumentSequence,
                                    .PageSequence = pageSeqenceSort
                                    })

            For Each imageInTiff As cDocument In othersInTiff
                pageSeqenceSort += 1
                ' Example: PDF PageSequence 3 and 2 new TIFs, so the first row found is written as
                ' 5 and the second as 6. A row is left alone when it already holds that number.
                If imageInTiff.PageSequence <> pageSeqenceSort + newTiffCount - 1 Then
                    lstSqlUpdates.Add($"update tblDocument set PageSequence = {pageSeqenceSort + newTiffCount - 1} where documentid = {imageInTiff.DocumentID}")
                End If
            Next
            ' All updates go as one batch, and none when no row needs changing. Any exception is
            ' caught and dropped, so the caller is not told whether the numbers changed.
            If lstSqlUpdates.Count > 0 Then ExecuteQuery(String.Join(Environment.NewLine, lstSqlUpdates))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Takes the first matching setting value converted to Boolean. When no such row exists,
    ''' FirstOrDefault yields False.
    ''' </summary>
    Public Function GetStoreAsPDF() As Boolean
        Return Query(Of Boolean)("select top 1 settingvalue from tblsetting (nolock) where settingkey = 'StoreDocumentsAsPdfA'").FirstOrDefault

    End Function
    ''' <summary>
    ''' The IDs are joined into a literal IN list, so 3 and 8 give 'in (3,8)'. Every column is
    ''' mapped onto cDocumentEndorsement by name.
    ''' </summary>
    Public Function GetDocumentEndorsements(documentIds As List(Of Integer)) As List(Of cDocumentEndorsement)
        Return Query(Of cDocumentEndorsement)($"select * from tblDocumentEndorsement (nolock) where documentid in ({String.Join(",", documentIds)})")
    End Function

    ''' <summary>
    ''' Sends one batch holding an UPDATE per endorsement, each setting that endorsement's Page and
    ''' DocumentID. Returns an empty string on success and the full exception text otherwise, so
    ''' callers check for an empty result instead of catching.
    ''' </summary>
    Public Function UpdateDocumentEndorsementPages(endorsements As List(Of cDocumentEndorsement)) As String
        Dim sReturnMessage As String = String.Empty
        Try
            Dim sql As String = String.Join(Environment.NewLine, endorsements.Select(Function(x) $" update tblDocumentEndorsement set page = {x.Page}, documentid = {x.DocumentID} where DocumentEndorsementID = {x.DocumentEndorsementID} "))
            ExecuteQuery(sql)
        Catch ex As Exception
            sReturnMessage = ex.ToString
        End Try
        Return sReturnMessage
    End Function

    ''' <summary>
    ''' Matches sourceid exactly, so rows hidden earlier by negating SourceTableID are not returned
    ''' for a positive sourceid. IsCitation is 1 only when the source table is tblCaseDocket and
    ''' some tblcitation row has that ID as casedocketid; otherwise it is 0.
    ''' </summary>
    Public Function GetOtherPageDocuments(sourceid As Integer, sourcetable As String) As List(Of cDocument)
        Return Query(Of cDocument)($"SELECT tblDocument.DocumentID
	,tblDocument.SourceTableID
	,tblDocument.SourceTableName
	,tblDocument.DocumentShare
	,tblDocument.DocumentPath
	,tblDocument.DocumentExtension
	,tblDocument.DocumentImage
	,tblDocument.DocumentSequence
	,tblDocument.PageSequence
	,tblDocument.OriginalDocumentShare
	,tblDocument.OriginalDocumentPath
	,tblDocument.OriginalDocumentExtension
	,tblDocument.OriginalDocumentImage
	,tblDocument.CreateDate
	,tblDocument.CreateByUserID
	,tblDocument.ModifyByUserID
	,tblDocument.ModifyDate
	,(
		CASE 
			WHEN EXISTS (
					SELECT *
					FROM tblcitation(NOLOCK)
					WHERE tblcitation.casedocketid = tbldocument.sourcetableid
						AND tbldocument.sourcetablename = 'tblCaseDocket'
					)
				THEN 1
			ELSE 0
			END
		) AS IsCitation
FROM tbldocument(NOLOCK)
WHERE sourcetableid = {sourceid}
	AND sourcetablename = @sourcetable", New With {.sourcetable = sourcetable})
    End Function

    ''' <summary>
    ''' Deletes nothing. It negates SourceTableID on every other row of the source except
    ''' documentid, so GetOtherPageDocuments and the default selection no longer find them. Example:
    ''' source 57 with rows 10, 11 and 12 and documentid 11 leaves 11 at 57 and sets 10 and 12 to
    ''' -57. Returns an empty string or the exception text.
    ''' </summary>
    Public Function DeleteOtherPageDocuments(sourceid As Integer, sourcetable As String, documentid As Integer) As String
        Dim sReturnMessage As String = String.Empty
        Try
            Dim sql As String = $"update tbldocument set sourcetableid = -1 * sourcetableid where sourcetableid = {sourceid} and sourcetablename = @sourcetable and documentid <> {documentid}"
            ExecuteQuery(sql, New With {.sourcetable = sourcetable})
        Catch ex As Exception
            sReturnMessage = ex.ToString
        End Try
        Return sReturnMessage
    End Function
    Public Function HowManyTifFilesExist(sourceid As Integer, sourcetable As String) As Integer
        Dim iSequence As Integer = -1
        Try
            ' A failed count returns -1, so ResequencePageNumbers doesn't take it for "no TIFs
            ' yet" and GetNextPageNumber starts at 1.
            iSequence = Query(Of Integer)("Select count(*) from tblDocument WITH(NOLOCK) where SourcetableId = @SourceTableID AND SourceTableName = @SourcetableName AND DocumentExtension = 'tif'", New With {.SourceTableID = sourceid, .SourceTableName = sourcetable}).FirstOrDefault
        Catch ex As Exception
            'This is a test run. We must run up to 20 times concurrently.
            'This sometimes cause a SQL issue.
        End Try

        Return iSequence
    End Function

    Public Function GetNextPageNumber(sourceid As Integer, sourcetable As String) As Integer
        'Find the last Tif file.
        'Using the last Tif file, tblDocument.Sequence we determine out new right hand number.
        'Example: Our New document we are working on is Sequence = 2 .. We have three TIFs then we start at Sequence D-4 X04
        Dim iSequence As Integer = HowManyTifFilesExist(sourceid, sourcetable)

        ' Turns the count into the next page number: 3 existing TIFs give 4, no TIFs give 1, and a
        ' failed count (-1) also gives 1.
        Select Case iSequence
            Case -1
                iSequence = 1
            Case Else
                iSequence += 1
        End Select
        GetNextPageNumber = iSequence
    End Function
    ''' <summary>
    ''' Runs the stored procedure named by spName with the source, the base document ID and the page
    ''' number. The share and file name it returns come back through the ByRef arguments. When
    ''' either comes back blank, the parent row's extension is marked and an exception carries the
    ''' inputs.
    ''' </summary>
    Public Sub ModifyFileOutputPath(spName As String, ByRef baseDocumentId As Integer, ByRef document As cDocument, pageNumber As Integer, ByRef newDocumentShare As String, ByRef newDocumentPath As String)

        ' Built only for the exception message below; the procedure gets its values from
        ' dParameters.
        Dim SpParameter As String = $"SourceTableName={document.SourceTableName} , SourceTableID={document.SourceTableID} ImageAccessType=Empty DocumentID={baseDocumentId} DocumentExtension=tif PageNumber={pageNumber}, Parent Document = {document.DocumentID}"


        Dim dParameters As New DynamicParameters
        dParameters.AddDynamicParams(New With {.SourceTableName = document.SourceTableName, .SourceTableID = document.SourceTableID, .ImageAccessType = "", .DocumentID = baseDocumentId, .DocumentExtension = "tif", .pageNumber = pageNumber})

        ' Output parameters need a size, and 1000 and 2500 characters bound the share and file
        ' name read back. Get returns them only after ExecuteQuery has run.
        dParameters.Add("ImageUNC", Nothing, DbType.String, ParameterDirection.Output, 1000)
        dParameters.Add("FileName", Nothing, DbType.String, ParameterDirection.Output, 2500)

        ExecuteQuery(spName, dParameters, CommandType.StoredProcedure)
        newDocumentShare = dParameters.Get(Of String)("ImageUNC")
        newDocumentPath = dParameters.Get(Of String)("FileName")

        If String.IsNullOrWhiteSpace(newDocumentShare) OrElse
           String.IsNullOrWhiteSpace(newDocumentPath) Then
            ' The mark is written before the throw so the row keeps it. For example, 'pdf' becomes
            ' 'pdf_SP_No_Return_Error', which no longer matches the default selection's extension
            ' list.
            ExecuteQuery($"update [tblDocument] set [DocumentExtension] = [DocumentExtension] + '_SP_No_Return_Error' where documentid = {document.DocumentID} ")
            Throw New Exception($"Error: Failed to get information back from {spName} Given {Environment.NewLine}{SpParameter}{Environment.NewLine}")
        End If

    End Sub

    ''' <summary>
    ''' Stores the document through _update after normalizing the location, so the share ends in
    ''' exactly one backslash and the path starts with none. Example: share '\\srv\img\\' and path
    ''' '\\a\1.tif' are stored as '\\srv\img\' and 'a\1.tif', and a missing share becomes '\'.
    ''' Returns False when no row matched or any exception occurred.
    ''' </summary>
    Public Function SaveImage(document As cDocument) As Boolean
        Dim emptyBin() As Byte = {}

        Dim sCleanFolder As String = If(IsNothing(document.DocumentShare), String.Empty, document.DocumentShare).Trim()
        Dim sCleanPath As String = If(IsNothing(document.DocumentPath), String.Empty, document.DocumentPath).Trim()

        While sCleanFolder.EndsWith("\")
            sCleanFolder = sCleanFolder.Substring(0, sCleanFolder.Length - 1)
        End While
        sCleanFolder &= "\"
        'Path Cleaning Rules.
        If sCleanFolder.EndsWith("\") Then
            While sCleanPath.StartsWith("\")
                sCleanPath = sCleanPath.Substring(1)
            End While
        End If

        Try
            ' Null images are sent as empty byte arrays, so the columns receive zero-length binary
            ' instead of NULL.
            Return ExecuteQuery(_update, New With {
                        .SourceTableName = document.SourceTableName,
                        .SourceTableID = document.SourceTableID,
                        .documentShare = sCleanFolder,
                        .documentPath = sCleanPath,
                        .DocumentExtension = document.DocumentExtension,
                        .DocumentSequence = document.DocumentSequence,
                        .PageSequence = document.PageSequence,
                        .OriginalDocumentShare = document.OriginalDocumentShare,
                        .OriginalDocumentPath = document.OriginalDocumentPath,
                        .OriginalDocumentExtension = document.OriginalDocumentExtension,
                        .eRecordID = document.eRecordID,
                        .CreateByUserID = document.CreateByUserID,
                        .CreateDate = document.CreateDate,
                        .ModifyByUserID = document.ModifyByUserID,
                        .ModifyDate = document.ModifyDate,
                        .DocumentID = document.DocumentID,
                        .DocumentImage = If(document.DocumentImage Is Nothing, emptyBin, document.DocumentImage),
                        .OriginalDocumentImage = If(document.OriginalDocumentImage Is Nothing, emptyBin, document.OriginalDocumentImage)
                            }) > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when exactly one row changed, and a failure or exception message
    ''' otherwise. The optional arguments are always written, so a call with only the first three
    ''' resets Conformance to '', OCRed to False, PageCount to 0 and HiddenPages to ''.
    ''' </summary>
    Public Function ChangeImageInformation(ByVal documentId As Integer, ByVal documentPath As String, ByVal documentExtension As String, Optional ByVal conformance As String = "", Optional ByVal ocred As Boolean = False, Optional ByVal pageCount As Integer = 0, Optional ByVal hiddenpages As String = "") As String
        Dim sReturnMessage As String = String.Empty
        Const sqlCmdUpdateExt As String =
       "UPDATE tblDocument" +
       " SET DocumentPath = @DocumentPath," +
       " DocumentExtension = @DocumentExtension," +
       " Conformance = @Conformance," +
       " OCRed = @OCRed," +
       " PageCount = @PageCount," +
       " HiddenPages = @HiddenPages" +
       " WHERE DocumentID = @DocumentID"

        Try
            If ExecuteQuery(sqlCmdUpdateExt, New With {
                                .documentPath = documentPath,
                                .documentExtension = documentExtension,
                                .documentId = documentId,
                                .conformance = conformance,
                                .ocred = ocred,
                                .pageCount = pageCount,
                                .hiddenpages = hiddenpages
                                }) <> 1 Then
                sReturnMessage = "Failed to update DocumentID " + documentId.ToString
            End If
        Catch ex As Exception
            sReturnMessage = "ChangeImageInformation() " + ex.Message
        End Try
        ChangeImageInformation = sReturnMessage
    End Function

    ''' <summary>
    ''' Updates only the Original location columns. Like ChangeImageInformation, it returns an empty
    ''' string only when exactly one row changed.
    ''' </summary>
    Public Function ChangeOriginalImageInformation(ByVal documentId As Integer, ByVal documentShare As String, ByVal documentPath As String, ByVal documentExtension As String) As String
        Dim sReturnMessage As String = String.Empty
        Const sqlCmdUpdateExt As String =
       "UPDATE tblDocument" +
       " SET OriginalDocumentPath = @DocumentPath," +
       "OriginalDocumentShare = @DocumentShare," +
       " OriginalDocumentExtension = @DocumentExtension" +
       " WHERE DocumentID = @DocumentID"

        Try
            If ExecuteQuery(sqlCmdUpdateExt, New With {.documentPath = documentPath, .documentExtension = documentExtension, .documentId = documentId, .documentShare = documentShare}) <> 1 Then
                sReturnMessage = "Failed to update DocumentID " + documentId.ToString
            End If
        Catch ex As Exception
            sReturnMessage = "ChangeImageInformation() " + ex.Message
        End Try
        ChangeOriginalImageInformation = sReturnMessage
    End Function

    ''' <summary>
    ''' Any count other than one, including 0 when the row is gone, comes back as the message. A
    ''' non-empty result therefore means the change did not land on exactly one row.
    ''' </summary>
    Public Function ChangeDocumentExtension(ByVal documentId As Integer, ByVal newDocExtension As String) As String
        Dim sReturnMessage As String = String.Empty
        Const sqlCmdUpdateExt As String =
       "UPDATE tblDocument" +
       " SET DocumentExtension = @DocumentExtension" +
       " WHERE DocumentID = @DocumentID"


        Try
            If ExecuteQuery(sqlCmdUpdateExt, New With {.DocumentExtension = newDocExtension, .DocumentID = documentId}) <> 1 Then
                sReturnMessage = "The document may have already been converted another process. " + documentId.ToString
            End If
        Catch ex As Exception
            sReturnMessage = "ChangeDocumentExtensionToErr() " + ex.Message
        End Try
        ChangeDocumentExtension = sReturnMessage
    End Function

    ''' <summary>
    ''' IDENT_CURRENT gives the last identity value issued for tblDocument in any session, without
    ''' inserting a row. Another process can take the following ID before the caller uses this
    ''' value.
    ''' </summary>
    Public Function WhatIsNextDocumentID() As Integer
        Return Query(Of Integer)("SELECT IDENT_CURRENT('tblDocument') ").FirstOrDefault
    End Function

    Public Function GetNextDocumentID() As Integer


        Return Query(Of Integer)("INSERT INTO tblDocument(CreateDate) values (GetDate()); Select @@IDENTITY").FirstOrDefault

    End Function

    ''' <summary>
    ''' Maps each row onto a new cDocument by column name. GetOrdinal falls back to a
    ''' case-insensitive match, and a column missing from the select makes it throw. The SqlInt32,
    ''' SqlString and SqlDateTime values are converted on assignment.
    ''' </summary>
    Private Function DataReaderToDocuments(reader As SqlDataReader) As cDocuments

        DataReaderToDocuments = New cDocuments

        Do While reader.Read()
            Dim rDocument As New cDocument

            rDocument.DocumentID = reader.GetSqlInt32(reader.GetOrdinal("documentid"))
            rDocument.SourceTableID = reader.GetSqlInt32(reader.GetOrdinal("sourcetableid"))
            rDocument.SourceTableName = reader.GetSqlString(reader.GetOrdinal("SourceTableName"))
            rDocument.DocumentShare = reader.GetSqlString(reader.GetOrdinal("DocumentShare"))
            rDocument.DocumentPath = reader.GetSqlString(reader.GetOrdinal("DocumentPath"))
            rDocument.DocumentExtension = reader.GetSqlString(reader.GetOrdinal("DocumentExtension"))
            ' TryCast turns a NULL image, which is read as DBNull, into Nothing instead of
            ' throwing.
            rDocument.DocumentImage = TryCast(reader.GetValue(reader.GetOrdinal("DocumentImage")), Byte())
            rDocument.DocumentSequence = reader.GetSqlInt32(reader.GetOrdinal("DocumentSequence"))
            rDocument.PageSequence = reader.GetSqlInt32(reader.GetOrdinal("PageSequence"))
            rDocument.OriginalDocumentShare = reader.GetSqlString(reader.GetOrdinal("OriginalDocumentShare"))
            rDocument.OriginalDocumentPath = reader.GetSqlString(reader.GetOrdinal("OriginalDocumentPath"))
            rDocument.OriginalDocumentExtension = reader.GetSqlString(reader.GetOrdinal("OriginalDocumentExtension"))
            rDocument.OriginalDocumentImage = TryCast(reader.GetValue(reader.GetOrdinal("OriginalDocumentImage")), Byte())
            rDocument.ModifyByUserID = reader.GetSqlInt32(reader.GetOrdinal("ModifyByUserId"))
            rDocument.ModifyDate = reader.GetSqlDateTime(reader.GetOrdinal("ModifyDate"))
            rDocument.CreateByUserID = reader.GetSqlInt32(reader.GetOrdinal("CreateByUserId"))
            rDocument.CreateDate = reader.GetSqlDateTime(reader.GetOrdinal("CreateDate"))

            DataReaderToDocuments.Add(rDocument)


        Loop
    End Function
End Class
End Namespace
