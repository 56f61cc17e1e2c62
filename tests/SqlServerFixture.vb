' Starts the SQL Server stand-in (stubs/SqlServer) on a free port, on a fresh SQLite file, and stops it after the tests.
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = Process.Start("dotnet", {IO.Path.Combine(AppContext.BaseDirectory, "SqlServer.dll"), Port.ToString(), IO.Path.GetTempFileName()})
        For i = 1 To 100 ' until it listens
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class
