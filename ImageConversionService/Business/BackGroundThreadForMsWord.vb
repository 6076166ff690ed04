Imports System.IO
Imports System.Threading

Namespace Business
''' <summary>
''' Turns a Word file (doc, docx, or docf, a Word file under another extension) into a PDF beside
''' it and points the record at the PDF. Microsoft Word is not at hand here, so LibreOffice does
''' the conversion (soffice --headless --convert-to pdf, Debian libreoffice-writer-nogui).
''' </summary>
Public NotInheritable Class BackGroundThreadForMsWord
    ''' <summary>
    ''' LibreOffice runs one conversion at a time in its own profile folder.
    ''' </summary>
    Private Shared ReadOnly _Locker As New Object

    ''' <summary>
    ''' Returns "" on success, otherwise the error text. A password-protected file gives a text
    ''' containing ERR_Password_Protected.
    ''' </summary>
    Public Shared Function ProcessWork(ByVal documentId As Integer, ByVal fullPath As String, ByVal documentPath As String, ByVal connectionString As String, ByVal deleteSourceFile As Boolean) As String
        Dim zError As String = String.Empty
        Try
            If Profile._convertWordInSeperateThread Then
                Dim worker As New Thread(Sub() zError = ConvertToPdf(fullPath))
                worker.Start()
                worker.Join()
            Else
                zError = ConvertToPdf(fullPath)
            End If
            If zError = String.Empty Then
                Dim dData As New Data.dDocuments(connectionString)
                zError = dData.ChangeImageInformation(documentId, bDocuments.ReplaceExtension(documentPath, ".pdf"), "pdf")
                If zError = String.Empty AndAlso deleteSourceFile Then DeleteFilesWhenAvailable.DeleteFile(fullPath, True, Nothing)
            End If
        Catch ex As Exception
            zError = ex.ToString
        End Try
        Return zError
    End Function

    Private Shared Function ConvertToPdf(ByVal fullPath As String) As String
        Dim tempFolder As String = Path.GetFullPath(If(String.IsNullOrEmpty(Profile._tempFolder), Path.GetTempPath, Profile._tempFolder))
        Dim folder As String = Path.Combine(tempFolder, "WordToPdf", Guid.NewGuid.ToString("N"))
        Try
            Directory.CreateDirectory(folder)
            ' soffice reads a backslash in a file name as a folder separator, so it converts a copy
            ' with a plain name.
            Dim source As String = Path.Combine(folder, "source" & Path.GetExtension(fullPath))
            File.Copy(fullPath, source)
            Dim start As New ProcessStartInfo("soffice", $"--headless --norestore ""-env:UserInstallation=file://{Path.Combine(tempFolder, "WordToPdfProfile")}"" --convert-to pdf --outdir ""{folder}"" ""{source}""") With {
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
            Dim output As String
            SyncLock _Locker
                Using p As Process = Process.Start(start)
                    Dim standardOutput = p.StandardOutput.ReadToEndAsync()
                    output = p.StandardError.ReadToEnd() & standardOutput.Result
                    p.WaitForExit()
                End Using
            End SyncLock
            Dim pdf As String = Path.Combine(folder, "source.pdf")
            If Not File.Exists(pdf) Then
                If IsPasswordProtected(source) Then Return $"{Data.dDocuments.ERR_Password_Protected} {fullPath} is password protected."
                Return $"Word to PDF failed for {fullPath}: {output}"
            End If
            File.Copy(pdf, bDocuments.ReplaceExtension(fullPath, ".pdf"), True)
            Return String.Empty
        Catch ex As Exception
            Return ex.ToString
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Function

    ''' <summary>
    ''' A password-protected Word file is an OLE compound file: a docx one holds a stream named
    ''' EncryptedPackage, a doc one has fEncrypted set in the FIB (wIdent A5EC) that opens its
    ''' WordDocument stream. Directory entries and streams start on 64-byte bounds.
    ''' </summary>
    Private Shared Function IsPasswordProtected(ByVal file As String) As Boolean
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        If bytes.Length < 512 OrElse BitConverter.ToUInt64(bytes, 0) <> &HE11AB1A1E011CFD0UL Then Return False
        For offset As Integer = 512 To bytes.Length - 128 Step 64
            If BitConverter.ToUInt16(bytes, offset + 64) = 34 AndAlso Text.Encoding.Unicode.GetString(bytes, offset, 32) = "EncryptedPackage" Then Return True
            If BitConverter.ToUInt16(bytes, offset) = &HA5EC AndAlso BitConverter.ToUInt16(bytes, offset + 2) >= &HC1 Then Return (BitConverter.ToUInt16(bytes, offset + 10) And &H100) <> 0
        Next
        Return False
    End Function
End Class
End Namespace
