Imports System.IO
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

<Collection("Database")>
Public Class StartupTests
    Private ReadOnly Host As SqlServerStandIn

    ''' <summary>
    ''' xUnit passes in the collection's single SqlServerStandIn, so the server process is started
    ''' once and every test in the collection shares it.
    ''' </summary>
    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    <Fact>
    Public Sub InitNewOnNewDatabaseRunsUpdateAndCloseWritesJobLog()
        ' Folder is passed ByRef to Start, so the test learns the folder's path and can read its
        ' ini and start a second manager on the same database.
        Dim Folder As String = Nothing
        Dim Manager = Host.Start(Folder)
        Assert.Equal(ConnectionState.Open, Manager.SQLDBConnection.State)
        ' The database is new, so InitNew has to run the update that brings it to 19.3.5.
        Assert.Equal("19.3.5", SqlServer.Scalar(Manager, "Select DatabaseVersion From Table_DatabaseInformation"))
        Assert.Equal("45", Manager.CountryCode)
        Dim Ini As String = File.ReadAllText(Folder & "UserManagement.ini")
        ' NewProgramFolder wrote a version 0 ini with the password in plain text, and InitNew is
        ' expected to rewrite it as version 1 without that text.
        Assert.Contains("Version = 1", Ini)
        Assert.DoesNotContain(SqlServer.Password, Ini)
        Manager.Write2LogFile("Step", "done")
        Manager.CloseProgram()
        Assert.Equal(ConnectionState.Closed, Manager.SQLDBConnection.State)

        ' A second manager on the same folder shows that the rewritten ini still yields the login
        ' and password, and that the run just closed left exactly one JobLogs row without errors.
        Dim Reader = New Global.UserManagement.UserManagement
        Reader.InitNew(True, Folder)
        Assert.Equal(SqlServer.Login, Reader.StudentsServerUser)
        Assert.Equal(SqlServer.Password, Reader.StudentsServerPassword)
        Assert.Equal(1, SqlServer.Scalar(Reader, "Select Count(*) From JobLogs Where (HasErrors = 0) And (OccuredErrors Is Null)"))
        Dim Log As String = CStr(SqlServer.Scalar(Reader, "Select Log From JobLogs"))
        Assert.Contains("Program Starting", Log)
        ' Write2LogFile joins the step and its text with three tabs.
        Assert.Contains("Step" & vbTab & vbTab & vbTab & "done", Log)
        Assert.Contains("Program Finished Running", Log)
        Reader.CloseSQLConnections()
    End Sub

    ''' <summary>
    ''' 19.3.4 and 19.2.12 are both older than 19.3.5, so each check runs the update again, while an
    ''' empty or Null version makes the check throw instead of updating.
    ''' </summary>
    <Fact>
    Public Sub OlderDatabaseVersionStartsUpdate()
        Dim Folder As String = Nothing
        Dim Manager = Host.Start(Folder)
        SqlServer.Execute(Manager, "Update Table_DatabaseInformation Set DatabaseVersion = '19.3.4'")
        Manager.Check4DatabaseInformationTableNoErrorHandling()
        Assert.Equal("19.3.5", SqlServer.Scalar(Manager, "Select DatabaseVersion From Table_DatabaseInformation"))
        SqlServer.Execute(Manager, "Update Table_DatabaseInformation Set DatabaseVersion = '19.2.12'")
        Manager.Check4DatabaseInformationTableNoErrorHandling()
        Assert.Equal("19.3.5", SqlServer.Scalar(Manager, "Select DatabaseVersion From Table_DatabaseInformation"))
        SqlServer.Execute(Manager, "Update Table_DatabaseInformation Set DatabaseVersion = ''")
        Assert.Throws(Of Exception)(Sub() Manager.Check4DatabaseInformationTableNoErrorHandling())
        SqlServer.Execute(Manager, "Update Table_DatabaseInformation Set DatabaseVersion = Null")
        Assert.Throws(Of Exception)(Sub() Manager.Check4DatabaseInformationTableNoErrorHandling())
        Manager.CloseSQLConnections()
    End Sub

    ''' <summary>
    ''' Seeds log rows 31 and 29 days old, so the pruning on close must drop the first and keep the
    ''' second.
    ''' </summary>
    <Fact>
    Public Sub CloseProgramRecordsErrorsAndDropsOldJobLogs()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "Insert Into JobLogs (ProgramName, RunDate, Log) Values ('Old', DateAdd(day, -31, GetDate()), ''), ('Recent', DateAdd(day, -29, GetDate()), '')")
        Manager.Write2LogFile("Import", "Row 7 failed", True)
        Manager.HasErrorStr = "Extra"
        ' Write2LogFile with True appends the line, ending in a newline, to the error mail body,
        ' while HasErrorStr is kept apart from it until CloseProgram joins both, after a blank
        ' line, into OccuredErrors.
        Assert.Equal("Import" & vbTab & vbTab & vbTab & "Row 7 failed" & vbNewLine, Manager.GlobalProgramErrorMailBody)
        Manager.CloseProgram()

        ' Reader starts on a fresh database of its own, is then pointed at Manager's database by
        ' name and connects there, and the Using block closes that connection at the end.
        Dim Reader = Host.Start()
        Reader.StudentsServerDataBaseName = Manager.StudentsServerDataBaseName
        Using Connection = Reader.Connect2SQLServerNoErrorHandling()
            Reader.SQLDBConnection = Connection
            ' The run Manager closed is logged under ScriptName, so leaving that row out leaves
            ' only the seeded row that survived.
            Assert.Equal("Recent", SqlServer.Scalar(Reader, "Select ProgramName From JobLogs Where ProgramName <> '" & Reader.ScriptName & "'"))
            Assert.Equal(0, SqlServer.Scalar(Reader, "Select Count(*) From JobLogs Where ProgramName = 'Old'"))
            Dim Errors As String = CStr(SqlServer.Scalar(Reader, "Select OccuredErrors From JobLogs Where HasErrors = 1"))
            Assert.Equal("Import" & vbTab & vbTab & vbTab & "Row 7 failed" & vbNewLine & vbNewLine & "Extra", Errors)
        End Using
    End Sub

    <Fact>
    Public Sub InfoHandlerCollectsPrintText()
        Dim Manager = Host.Start()
        ' The handler is attached only around the first batch, so 'ignored' is printed while
        ' nothing is listening and must not reach the collected text.
        Manager.SQLDBConnection_Add_InfoHandler()
        SqlServer.Execute(Manager, "Print 'first'; Print 'second'")
        Manager.SQLDBConnection_Remove_InfoHandler()
        SqlServer.Execute(Manager, "Print 'ignored'")
        Dim Messages As String = Manager.SQLDBConnection_InfoHandler_Message()
        Assert.Contains("first", Messages)
        Assert.Contains("second", Messages)
        Assert.DoesNotContain("ignored", Messages)
        Manager.CloseSQLConnections()
    End Sub

    ''' <summary>
    ''' A missing ini gives FileNotFoundException, while an ini with an empty SQLServer value fails
    ''' with a plain Exception when the connection is attempted.
    ''' </summary>
    <Fact>
    Public Sub MissingIniOrServerFails()
        Dim Folder As String = Host.NewProgramFolder()
        File.Delete(Folder & "UserManagement.ini")
        Assert.Throws(Of FileNotFoundException)(Sub() Call New Global.UserManagement.UserManagement().InitNew(True, Folder))
        File.WriteAllLines(Folder & "UserManagement.ini", {"SQLServer = ", "DatabaseName = X"})
        Assert.Throws(Of Exception)(Sub() Call New Global.UserManagement.UserManagement().InitNew(True, Folder))
    End Sub
End Class
