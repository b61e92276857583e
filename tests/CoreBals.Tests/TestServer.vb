Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

' Brings up, once for the whole test run, the SQL Server stand-in (stubs/SqlServer, started with
' database/schema.sql and a data folder of its own) and an SMTP server (python3-aiosmtpd writing a
' maildir), each on a free port; every new database's configuration is pointed at that SMTP port.
Public NotInheritable Class TestServer

    Public Shared SmtpPort As Integer = 0
    Public Shared ReadOnly MailDir As String = Path.Combine(Path.GetTempPath(), "corebals-mail-" & Guid.NewGuid().ToString("N"))

    Private Shared ReadOnly _lock As New Object
    Private Shared _port As Integer = 0

    ' A connection string to a new, empty database built from the schema, one per catalog name.
    Public Shared Function ConnectionString(ByVal catalog As String) As String
        SyncLock _lock
            If _port = 0 Then Start()
        End SyncLock
        Dim cs As String = "Data Source=127.0.0.1," & _port & ";Initial Catalog=" & catalog & ";User ID=sa;Password=any;"
        Execute(cs, "Update [Core] Set smtpServerPort='" & SmtpPort & "' Where ID=1;")
        Return cs
    End Function

    ' Runs SQL straight against a test database, for input that no job of the library writes.
    Public Shared Function Execute(ByVal cs As String, ByVal sql As String) As Object
        Using conn As New SqlClient.SqlConnection(cs)
            conn.Open()
            Return New SqlClient.SqlCommand(sql, conn).ExecuteScalar()
        End Using
    End Function

    ' A user without FullControl (no user type) whose own group is a new group.
    Public Shared Function AddPlainUser(ByVal cs As String, ByVal username As String) As Core.Bals.User
        Dim groupID As Integer = New Core.Bals.Groups(cs, 1).InsertGroup(New Core.Bals.Group(cs, 1) With {.Name = username, .Type = "User"}).RecordID
        Dim u As New Core.Bals.User(0, cs, 1) With {.Description = "", .Phone = "", .Firstname = username, .Lastname = "Plain", .UserName = username, .Email = username & "@example.com"}
        Dim userID As Integer = New Core.Bals.Users(cs, 1).InsertUser(0, u).RecordID
        Dim saved As New Core.Bals.User(userID, cs, 1)
        saved.AssociatedGroupID = groupID
        Xunit.Assert.True(New Core.Bals.Users(cs, 1).UpdateUser(0, saved).Value)
        Return New Core.Bals.User(userID, cs, 1)
    End Function

    Public Shared Function RepositoryRoot() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While dir IsNot Nothing AndAlso Not File.Exists(Path.Combine(dir.FullName, "database", "schema.sql"))
            dir = dir.Parent
        End While
        Return dir.FullName
    End Function

    Private Shared Sub Start()
        Dim root As String = RepositoryRoot()
        Dim data As String = Path.Combine(Path.GetTempPath(), "corebals-sql-" & Guid.NewGuid().ToString("N"))
        Dim server As Process = Watched(String.Format("dotnet ""{0}"" --port 0 --data ""{1}"" --script ""{2}""",
            Path.Combine(root, "stubs", "SqlServer", "bin", "Release", "net10.0", "SqlServer.dll"), data, Path.Combine(root, "database", "schema.sql")))
        AddHandler server.ErrorDataReceived, Sub(s, e) Console.Error.WriteLine(e.Data)
        server.BeginErrorReadLine()
        Dim line As String = server.StandardOutput.ReadLine()
        Dim m As Match = Regex.Match(If(line, ""), "listening on 127\.0\.0\.1:(\d+)")
        If Not m.Success Then Throw New InvalidOperationException("The SQL Server stand-in did not start: " & line)
        _port = CInt(m.Groups(1).Value)

        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        SmtpPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Watched("/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:" & SmtpPort & " -c aiosmtpd.handlers.Mailbox """ & MailDir & """ >/dev/null 2>&1")
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", SmtpPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ' Starts a command that stops as soon as this test process is gone (the test host may end
    ' without running exit handlers).
    Private Shared Function Watched(ByVal command As String) As Process
        Dim script As String = command & " & c=$!; while kill -0 " & Process.GetCurrentProcess().Id & " 2>/dev/null && kill -0 $c 2>/dev/null; do sleep 1; done; kill $c 2>/dev/null"
        Dim info As New ProcessStartInfo("/bin/bash", "-c '" & script & "'")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Return Process.Start(info)
    End Function

    ' The text of every message the SMTP server has delivered so far.
    Public Shared Function DeliveredMessages() As List(Of String)
        Dim messages As New List(Of String)
        Dim folder As String = Path.Combine(MailDir, "new")
        If Directory.Exists(folder) Then
            For Each f As String In Directory.GetFiles(folder)
                messages.Add(File.ReadAllText(f))
            Next
        End If
        Return messages
    End Function

End Class
