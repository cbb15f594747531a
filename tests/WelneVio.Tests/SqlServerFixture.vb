Imports System.Net
Imports System.Net.Sockets

''' <summary>Runs the SQL Server stand-in on a free port of this machine for the tests.</summary>
Public Class SqlServerFixture
    Implements IDisposable

    Private ReadOnly m_Process As Process
    Public ReadOnly Port As Integer
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sqlstandin-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & Port & " """ & Folder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        m_Process = Process.Start(info)
        m_Process.StandardOutput.ReadLine()
        ' what the server writes later is read and dropped, so it never waits on a full pipe
        Dim drain As New Threading.Thread(Sub() m_Process.StandardOutput.ReadToEnd()) With {.IsBackground = True}
        drain.Start()
    End Sub

    Public Function ConnectionString(database As String) As String
        Return "Server=127.0.0.1," & Port & ";Database=" & database & ";User ID=tester;Password=pw;Persist Security Info=True;"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Process.HasExited Then m_Process.Kill()
    End Sub
End Class

<CollectionDefinition("sql")>
Public Class SqlCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
