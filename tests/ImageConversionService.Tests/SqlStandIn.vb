Imports System.Diagnostics
Imports System.IO.Compression

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free port with the shipped Schema.sql and
''' a fresh database in a temporary folder, which also holds the tests' files.
''' </summary>
Public Class SqlStandIn
    Implements IDisposable
    ''' <summary>
    ''' Initialised before the constructor body runs, so the database path built there already has a
    ''' folder to live in.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("ics").FullName
    Public ReadOnly ConnectionString As String
    Private ReadOnly _server As Process

    Public Sub New()
        ' Runs from the test output folder so that SqlServer.dll and Schema.sql resolve relative
        ' to it. Standard output is redirected so that the port the server picked can be read
        ' back.
        _server = Process.Start(New ProcessStartInfo("dotnet", $"SqlServer.dll 0 ""{Path.Combine(Folder, "db.sqlite")}"" Schema.sql") With {
            .WorkingDirectory = AppContext.BaseDirectory, .RedirectStandardOutput = True})
        ' Blocks until the server writes its first line. The constructor does not return until
        ' then, so every test starts against a running server.
        Dim line As String = _server.StandardOutput.ReadLine()
        ' The port is the text after the last colon of that line, so a line ending ":51234" gives
        ' port 51234. SQL Server connection strings separate host and port with a comma.
        ConnectionString = $"Server=127.0.0.1,{line.Substring(line.LastIndexOf(":") + 1)};Database=Imaging;User Id=sa;Password=sa;Encrypt=false"
    End Sub

    ''' <summary>
    ''' Writes a one-paragraph Word (docx) file at path, whatever its extension.
    ''' </summary>
    Public Shared Sub WriteWordFile(path As String)
        ' Writes the three parts a Word package needs to open: content types, the package
        ' relationship pointing at the main document, and the document with its one paragraph.
        Using zip As ZipArchive = ZipFile.Open(path, ZipArchiveMode.Create)
            For Each part In {
                ("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"),
                ("_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"),
                ("word/document.xml", "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>Order of the court</w:t></w:r></w:p></w:body></w:document>")}
                ' The writer is disposed before the next entry is created, because an archive in
                ' Create mode lets only one entry stream be open at a time.
                Using w As New StreamWriter(zip.CreateEntry(part.Item1).Open())
                    w.Write(part.Item2)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The tests' files share the same temporary folder, so disposing also removes them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        ' Waiting for the process to exit after Kill lets it release db.sqlite before the folder
        ' holding it is deleted.
        _server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
