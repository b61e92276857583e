' Stand-in for SQL Server that hands the work to SQLite.
' A small TCP server on 127.0.0.1 speaking enough TDS for System.Data.SqlClient; each catalog is a
' SQLite file <data>/<catalog>.db built from the schema script on first use.
' Usage: dotnet run --project stubs/SqlServer -- --port 1433 --data <folder> --script database/schema.sql
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port = 1433, data = "data", script As String = Nothing
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--script" : script = args(i + 1)
            End Select
        Next
        Directory.CreateDirectory(data)
        Catalog.DataDir = Path.GetFullPath(data)
        If script IsNot Nothing Then Catalog.Script = File.ReadAllText(script)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsConnection(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module
