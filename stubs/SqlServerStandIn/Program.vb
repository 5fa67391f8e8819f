' SQL Server stand-in (replaces Microsoft SQL Server, which cannot be had here): listens on
' 127.0.0.1 at the port given, speaks TDS to System.Data.SqlClient and runs the T-SQL it receives
' on a SQLite file, which it builds from the .sql files of a folder when the file is missing.
' Usage: SqlServerStandIn <port> <database file> <folder of .sql files>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Dim port = Integer.Parse(args(0))
        Dim dbFile = Path.GetFullPath(args(1))
        If Not File.Exists(dbFile) Then
            Using db As New Engine(dbFile)
                For Each f In Directory.GetFiles(args(2), "*.sql").OrderBy(Function(x) x, StringComparer.Ordinal)
                    For Each r In db.Execute(File.ReadAllText(f), Nothing)
                        If TypeOf r Is Exception Then
                            Console.Error.WriteLine(Path.GetFileName(f) & ": " & DirectCast(r, Exception).Message)
                            Return 1
                        End If
                    Next
                Next
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", database " & dbFile)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim conn As New TdsConnection(client, dbFile)
            Dim th As New Thread(AddressOf conn.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function
End Module
