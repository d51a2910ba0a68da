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
        Server = Process.Start(Start)
        Server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>A new program folder with a version 0 UserManagement.ini naming a new database.</summary>
    Public Function NewProgramFolder(Optional Database As String = Nothing) As String
        DatabaseCounter += 1
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "um-program-" & Guid.NewGuid().ToString("N"))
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

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of SqlServerStandIn)
End Class
