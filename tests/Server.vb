' Starts the program as the README does, on spare ports, with a database of its own made from the
' schema. The web server's clock is set to Monday 30 November 2026, 12:00, with libfaketime.
Public Class Server
    Implements IDisposable

    Public ReadOnly Address As String
    Private ReadOnly data As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly root As String = AppContext.BaseDirectory
    Private ReadOnly start As Process

    Public Sub New()
        While Not File.Exists(Path.Combine(root, "start"))
            root = Path.GetDirectoryName(root)
        End While
        Dim ports As Integer() = SparePorts()
        Address = $"http://127.0.0.1:{ports(0)}/passwords/discovery/editaccountjob.aspx"
        Dim info As New ProcessStartInfo("faketime", {"-f", "@2026-11-30 12:00:00", "bash", Path.Combine(root, "start")}) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.Environment("PORT") = ports(0)
        info.Environment("FASTCGI_PORT") = ports(1)
        info.Environment("DATA") = data
        info.Environment("FAKETIME_ONLY_CMDS") = "mono"
        start = Process.Start(info)
        ' The servers' output is read, as a closed pipe would stop them, and told if they fail to start.
        Dim output As New Concurrent.ConcurrentQueue(Of String)
        AddHandler start.OutputDataReceived, Sub(sender, e) output.Enqueue(e.Data)
        AddHandler start.ErrorDataReceived, Sub(sender, e) output.Enqueue(e.Data)
        start.BeginOutputReadLine()
        start.BeginErrorReadLine()
        Using client As New HttpClient()
            For attempt As Integer = 1 To 180
                If start.HasExited Then Exit For
                Try
                    If client.GetAsync(Address + "?DiscoveryJobID=1").Result.IsSuccessStatusCode Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
        Throw New TimeoutException("The page did not answer. ./start said:" + vbLf + String.Join(vbLf, output))
    End Sub

    Private Shared Function SparePorts() As Integer()
        Dim listeners As Sockets.TcpListener() = {New Sockets.TcpListener(IPAddress.Loopback, 0), New Sockets.TcpListener(IPAddress.Loopback, 0)}
        Array.ForEach(listeners, Sub(listener) listener.Start())
        SparePorts = listeners.Select(Function(listener) CType(listener.LocalEndpoint, IPEndPoint).Port).ToArray()
        Array.ForEach(listeners, Sub(listener) listener.Stop())
    End Function

    ' Makes the database anew from the schema, with its sample data.
    Public Sub ResetDatabase()
        File.Delete(Path.Combine(data, "discovery.db"))
        Sql(File.ReadAllText(Path.Combine(root, "src", "App_Data", "schema.sql")))
    End Sub

    Public Function Sql(statements As String) As String
        Dim info As New ProcessStartInfo("sqlite3", Path.Combine(data, "discovery.db")) With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using sqlite As Process = Process.Start(info)
            sqlite.StandardInput.Write(statements)
            sqlite.StandardInput.Close()
            Sql = sqlite.StandardOutput.ReadToEnd().Trim()
            sqlite.WaitForExit()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops ./start, a child of faketime, which stops both servers.
        Process.Start("pkill", {"-TERM", "-P", start.Id.ToString()}).WaitForExit()
        start.WaitForExit(20000)
        Directory.Delete(data, True)
    End Sub

End Class
