Imports System.Diagnostics

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free port with the shipped Schema.sql and
''' a fresh database in a temporary folder, which also holds the tests' files.
''' </summary>
Public Class SqlStandIn
    Implements IDisposable
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("ics").FullName
    Public ReadOnly ConnectionString As String
    Private ReadOnly _server As Process

    Public Sub New()
        _server = Process.Start(New ProcessStartInfo("dotnet", $"SqlServer.dll 0 ""{Path.Combine(Folder, "db.sqlite")}"" Schema.sql") With {
            .WorkingDirectory = AppContext.BaseDirectory, .RedirectStandardOutput = True})
        Dim line As String = _server.StandardOutput.ReadLine()
        ConnectionString = $"Server=127.0.0.1,{line.Substring(line.LastIndexOf(":") + 1)};Database=Imaging;User Id=sa;Password=sa;Encrypt=false"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        _server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
