' Stand-in for the suite's Update.exe, the schema updater that UserManagement starts when the
' database has no Table_DatabaseInformation or an older version: it applies UserManagement.sql,
' shipped with the library, to the database that UserManagement.ini beside it names, reading the
' ini and connecting through the library's own code.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Module Program
    Function Main() As Integer
        Dim Manager As New UserManagement.UserManagement
        Manager.UserManagementINIFile()
        Dim Connection As SqlConnection = Manager.Connect2SQLServerNoErrorHandling("Update")
        Try
            Dim Script As String = IO.File.ReadAllText(Manager.Path & "UserManagement.sql")
            For Each Batch As String In Regex.Split(Script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If Batch.Trim <> "" Then
                    Using Command As New SqlCommand(Batch, Connection)
                        Command.ExecuteNonQuery()
                    End Using
                End If
            Next
        Finally
            Connection.Close()
        End Try
        ' Returning from Main lets Mono wait, at times for close to a minute, for an idle thread-pool
        ' worker to time out before the process ends; Environment.Exit ends it at once.
        Environment.Exit(0)
        Return 0
    End Function
End Module
