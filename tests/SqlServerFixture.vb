''' <summary>
''' Starts the SQL Server stand-in on a free loopback port with the schema and the sample data, and
''' points BROWSER at a command that does nothing, so that Main opens no browser.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The application base is tests/bin/<Configuration>/net48, not xunit's shadow copy.
        Dim bin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Dim root As String = bin.Parent.Parent.Parent.Parent.FullName
        Dim stubs As String = Path.Combine(root, "stubs", "SqlServer")
        Dim arguments As String = String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(stubs, "bin", bin.Parent.Name, "net10.0", "SqlServer.dll"),
                                                port, Path.Combine(root, "src", "Schema.sql"), Path.Combine(stubs, "Sample.sql"))
        server = Process.Start(New ProcessStartInfo("dotnet", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine() ' "listening on ..."
        ConnectionString = "Data Source=127.0.0.1," & port & ";User ID=sa;Password=x"
        Environment.SetEnvironmentVariable("BROWSER", "true")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

End Class
