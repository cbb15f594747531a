' Stand-in for Microsoft SQL Server: listens on 127.0.0.1 at the port given on the command line,
' speaks the part of the TDS protocol that Mono's System.Data.SqlClient uses, and keeps each
' database in a SQLite file (<database>.sqlite) in the folder given on the command line. T-SQL is
' rewritten into SQLite's dialect (Translator.vb). Sign-in is accepted for any SQL login.
'   mono SqlServerStandIn.exe <port> <folder>
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe <port> <data folder>")
            Environment.Exit(2)
        End If
        Dim folder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(folder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0) & ", data in " & folder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsSession(client, folder).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
