Imports Core.Bals
Imports Core.Libraries

' The library's example: opens a database on the SQL Server stand-in and runs a few of its jobs
' the way a caller would. The connection string may be given as the first argument.
Module Program

    Sub Main(ByVal args As String())
        Dim cs As String = If(args.Length > 0, args(0), "Data Source=127.0.0.1,1433;Initial Catalog=Example;User ID=sa;Password=any;")

        Dim config As New Core.Bals.Core(1, cs, 1)
        Console.WriteLine("Configuration: " & config.Name)

        Dim users As New Users(cs, 1)
        users.UpdateLoginPassword(1, "Example#1", config.SecureKey)
        Dim userID As Integer = users.Login("admin", "Example#1", config.SecureKey, config.LoginMaximumRetry)
        Console.WriteLine("Logged in as user " & userID)

        Dim announcements As New Announcements(cs, userID)
        For Each title As String In {"Welcome", "Maintenance tonight"}
            Dim announcement As New Announcement(cs, userID)
            announcement.Name = title
            announcement.StartDate = New Date(1900, 1, 1)
            announcement.EndDate = New Date(1900, 1, 1)
            announcements.InsertAnnouncement(0, announcement)
        Next
        For Each row As DataRow In announcements.GetAnnouncements("*", "", Nothing, "name").Rows
            Console.WriteLine("Announcement " & row("ID").ToString & ": " & row("name").ToString)
        Next

        Dim mail As New SendTemplateEmail(New EmailTemplate(1, cs, userID))
        mail.AddTo("admin@localhost")
        Console.WriteLine("E-mail sent: " & mail.SendEmail(cs, userID))
    End Sub

End Module
