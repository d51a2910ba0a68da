Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in once for the tests of the "Database" collection and gives each
''' test a folder of its own, laid out as a suite program's folder: Update.exe, the library and
''' UserManagement.sql, with a UserManagement.ini that names a fresh database.
''' </summary>
Public Class SqlServerStandIn
    Implements IDisposable

    Public Const Login As String = "umtest"
    Public Const Password As String = "Secret-1"
    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process
    Private ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "um-sql-" & Guid.NewGuid().ToString("N"))
    Private DatabaseCounter As Integer

    Public Sub New()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Dim Repository As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim Dll As String = Directory.GetFiles(Path.Combine(Repository, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).OrderByDescending(Function(F) File.GetLastWriteTime(F)).First()
        Dim Start As New ProcessStartInfo("dotnet", String.Join(" ", """" & Dll & """", Port, """" & DataFolder & """", Login, Password)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Start.EnvironmentVariables("STANDIN_PARENT_PID") = Process.GetCurrentProcess().Id.ToString()
        Server = Process.Start(Start)
        Server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>A new program folder with a version 0 UserManagement.ini naming a new database.</summary>
    Public Function NewProgramFolder(Optional Database As String = Nothing) As String
        DatabaseCounter += 1
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "UM-Program-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        For Each Name As String In {"Update.exe", "Update.exe.config", "UserManagement.dll", "ELDANOR.dll", "UserManagement.sql"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name), Path.Combine(Folder, Name))
        Next
        File.WriteAllLines(Path.Combine(Folder, "UserManagement.ini"), {
            "SQLServer = 127.0.0.1," & Port,
            "DatabaseName = " & If(Database, "Test" & DatabaseCounter),
            "SQLUser = " & Login,
            "SQLPassword = " & Password})
        Return Folder & Path.DirectorySeparatorChar
    End Function

    ''' <summary>A UserManagement started the way a suite program starts it, on a fresh database.</summary>
    Public Function Start(Optional ByRef Folder As String = Nothing) As Global.UserManagement.UserManagement
        Folder = NewProgramFolder()
        Dim Manager As New Global.UserManagement.UserManagement
        Manager.InitNew(True, Folder)
        Return Manager
    End Function

    Public Shared Function Scalar(Manager As Global.UserManagement.UserManagement, Sql As String) As Object
        Using Command As New SqlCommand(Sql, Manager.SQLDBConnection)
            Return Command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A date Offset days from today as the library's text date columns hold it (dd-MM-yyyy).</summary>
    Public Shared Function Day(Offset As Integer) As String
        Return Today.AddDays(Offset).ToString("dd-MM-yyyy")
    End Function

    Public Shared Function Rows(Manager As Global.UserManagement.UserManagement, Sql As String) As List(Of String)
        Dim Result As New List(Of String)
        Using Command As New SqlCommand(Sql, Manager.SQLDBConnection)
            Using Reader = Command.ExecuteReader()
                While Reader.Read()
                    Result.Add(String.Join("|", Enumerable.Range(0, Reader.FieldCount).Select(Function(I) If(Reader.IsDBNull(I), "null", CStr(Reader(I))))))
                End While
            End Using
        End Using
        Return Result
    End Function

    Public Shared Sub Execute(Manager As Global.UserManagement.UserManagement, Sql As String)
        Using Command As New SqlCommand(Sql, Manager.SQLDBConnection)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit()
        Try
            Directory.Delete(DataFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Starts the LDAP stand-in on 389 (the library's LDAP paths name no port) and the SMTP stand-in on
''' 25 (the library fixes that port). Tests set the directory's entries and read the mail folder.
''' </summary>
Public Class DirectoryAndMailStandIns
    Implements IDisposable

    Public Const DomainUser As String = "svc"
    Public Const DomainPassword As String = "Dir-Pass-1"
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "um-mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly DataFile As String = Path.Combine(Path.GetTempPath(), "um-ldap-" & Guid.NewGuid().ToString("N") & ".json")
    Private ReadOnly Servers As New List(Of Process)

    Public Sub New()
        SetDirectory("")
        Dim Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
        Servers.Add(StartNode(Path.Combine(Stubs, "Ldap"), """" & DataFile & """ 389"))
        Servers.Add(StartNode(Path.Combine(Stubs, "Smtp"), """" & Folder & """ 25"))
    End Sub

    Private Shared Function StartNode(Folder As String, Arguments As String) As Process
        Dim Start As New ProcessStartInfo("node", "server.js " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Folder}
        Start.EnvironmentVariables("STANDIN_PARENT_PID") = Process.GetCurrentProcess().Id.ToString()
        Dim Server = Process.Start(Start)
        Server.StandardOutput.ReadLine()
        Return Server
    End Function

    ''' <summary>
    ''' The directory of domain "localhost" (DC=school,DC=local) with its configuration partition and
    ''' NetBIOS name SCHOOL, plus the given entries (JSON objects, comma separated).
    ''' </summary>
    Public Sub SetDirectory(Entries As String)
        File.WriteAllText(DataFile, "{""accounts"":[{""name"":""localhost\\" & DomainUser & """,""password"":""" & DomainPassword & """}]," &
            """rootDSE"":{""defaultNamingContext"":""DC=school,DC=local"",""configurationNamingContext"":""CN=Configuration,DC=school,DC=local""}," &
            """entries"":[{""dn"":""DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""domain"",""domainDNS""]}}," &
            "{""dn"":""CN=Configuration,DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""configuration""]}}," &
            "{""dn"":""CN=Partitions,CN=Configuration,DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""crossRefContainer""]}}," &
            "{""dn"":""CN=SCHOOL,CN=Partitions,CN=Configuration,DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""crossRef""],""nCName"":""DC=school,DC=local"",""nETBIOSName"":""SCHOOL""}}" &
            If(Entries = "", "", "," & Entries) & "]}")
    End Sub

    ''' <summary>A user entry under OU=Users with the given extra attributes (JSON members).</summary>
    Public Shared Function User(Account As String, Optional Attributes As String = "") As String
        Return "{""dn"":""CN=" & Account & ",OU=Users,DC=school,DC=local"",""attributes"":{""objectClass"":[""top"",""person"",""organizationalPerson"",""user""],""sAMAccountName"":""" & Account & """" & If(Attributes = "", "", "," & Attributes) & "}}"
    End Function

    ''' <summary>The messages the SMTP stand-in received since the last call, oldest first.</summary>
    Public Function TakeMessages() As List(Of String)
        If Not Directory.Exists(Folder) Then Return New List(Of String)
        Dim Files = Directory.GetFiles(Folder).OrderBy(Function(F) F).ToList()
        Dim Messages = Files.Select(Function(F) File.ReadAllText(F)).ToList()
        Files.ForEach(Sub(F) File.Delete(F))
        Return Messages
    End Function

    ''' <summary>Adds the "localhost" domain account, whose mail server is the SMTP stand-in.</summary>
    Public Shared Sub AddDomainAccount(Manager As Global.UserManagement.UserManagement)
        SqlServerStandIn.Execute(Manager, "Insert Into DomainAccounts (Domain, DomainUser, DomainPassword, MailServer) Values ('localhost', '" & DomainUser & "', '" & DomainPassword & "', '127.0.0.1')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Server In Servers
            If Not Server.HasExited Then Server.Kill()
            Server.WaitForExit()
        Next
        File.Delete(DataFile)
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of SqlServerStandIn), ICollectionFixture(Of DirectoryAndMailStandIns)
End Class
