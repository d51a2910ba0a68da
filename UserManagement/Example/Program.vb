' A suite program in miniature: it starts UserManagement as the suite's programs do, runs two jobs
' and closes. run.sh starts the SQL Server stand-in for it on a fresh database.
Imports UserManagement

Module Program
    Sub Main()
        Dim Manager As New UserManagement.UserManagement
        ' The program's folder, given with a closing separator, is where UserManagement.ini and
        ' Update.exe lie.
        Manager.InitNew(True, AppDomain.CurrentDomain.BaseDirectory)
        Console.WriteLine("Database version: " & Manager.DatabaseVersion & ", SMS country code: " & Manager.CountryCode)

        Dim Fields As New List(Of UserManagement.UserManagement.DBField) From {
            New UserManagement.UserManagement.DBField("Domain", "school.example"),
            New UserManagement.UserManagement.DBField("DomainUser", "svc-users"),
            New UserManagement.UserManagement.DBField("DomainPassword", "not-shown"),
            New UserManagement.UserManagement.DBField("MailServer", "mail.school.example"),
            New UserManagement.UserManagement.DBField("Description", "Pupils"),
            New UserManagement.UserManagement.DBField("DisplayNameOnWeb", "School"),
            New UserManagement.UserManagement.DBField("ShowOnWeb", True)}
        Dim ID As Integer = Manager.SaveToDB(0, "DomainAccounts", Fields)
        Console.WriteLine("Saved domain account with ID " & ID)
        For Each Account In Manager.GetDomainAccounts()
            Console.WriteLine("Domain account " & Account.ID & ": " & Account.Domain & " (" & Account.Description & "), mail server " & Account.MailServer)
        Next
        Console.WriteLine("Columns of JobLogs: " & String.Join(", ", Manager.GetTableFieldNames("JobLogs")))

        Manager.CloseProgram()
        Console.WriteLine("Closed; the run is logged in JobLogs.")
    End Sub
End Module
