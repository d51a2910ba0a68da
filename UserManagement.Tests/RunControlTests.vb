Imports System.IO
Imports ELDANOR.Common
Imports Xunit
Imports SqlServer = UserManagement.Tests.SqlServerStandIn

''' <summary>
''' This class shares the "Database" collection, so it never runs in parallel with the picture and
''' SMS tests.
''' </summary>
<Collection("Database")>
Public Class RunControlTests
    Private ReadOnly Host As SqlServerStandIn

    Public Sub New(Host As SqlServerStandIn)
        Me.Host = Host
    End Sub

    ''' <summary>A process of this test's own, under a name no other process has.</summary>
    Private Shared Function StartOwnProcess(Name As String) As Process
        ' Copying /bin/sleep under a unique name means lookups by process name see only this
        ' test's processes. Because of the File.Exists check, a second call with the same name
        ' reuses the copy.
        Dim Program As String = Path.Combine(Path.GetTempPath(), Name)
        If Not File.Exists(Program) Then File.Copy("/bin/sleep", Program)
        ' The argument 60 keeps the process alive far longer than the test needs. UseShellExecute
        ' False starts the program directly.
        Dim Own = Process.Start(New ProcessStartInfo(Program, "60") With {.UseShellExecute = False})
        ' The 200 ms pause gives the new process time to appear in the process list before the
        ' caller queries it.
        Threading.Thread.Sleep(200)
        Return Own
    End Function

    <Fact>
    Public Sub ProcessesAreFoundCountedAndKilledByNameAndPid()
        Dim Manager = Host.Start()
        ' "umsleep" plus 8 hex digits makes 15 characters, which is the longest process name Linux
        ' keeps.
        Dim Name As String = "umsleep" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim First = StartOwnProcess(Name), Second = StartOwnProcess(Name)
        ' The query is upper-cased yet still finds the process, so name matching ignores case.
        Assert.True(Manager.CheckIfProgramIsRunning(Name.ToUpper()))
        Assert.Equal(2, Manager.CheckIfProgramIsRunningNumberOfTime(Name))
        ' Short-lived processes keep exiting while the process list is read.
        Dim Churn = Task.Run(Sub()
                                 Dim Until As DateTime = Now.AddSeconds(2)
                                 While Now < Until
                                     Process.Start(New ProcessStartInfo("/bin/true") With {.UseShellExecute = False}).WaitForExit()
                                 End While
                             End Sub)
        While Not Churn.IsCompleted
            ' The name with an extra "x" must not match, so a name only counts when it matches in
            ' full.
            Assert.False(Manager.CheckIfProgramIsRunning(Name & "x"))
            Assert.Equal(2, Manager.CheckIfProgramIsRunningNumberOfTime(Name))
            ' First must still be running after this loop, so a limit of 1 does not stop these
            ' processes yet. The limit of 0 used later stops them.
            Manager.KillProgramIfItRunsLongerThan(1, Name)
        End While
        Assert.False(First.HasExited)
        ' The name begins with "imacros", followed by 6 hex digits.
        Dim Macro = StartOwnProcess("imacros" & Guid.NewGuid().ToString("N").Substring(0, 6))
        ' Each PIDs_Insert call also adds a record to Pids, and PIDs_Delete takes one out. The
        ' list is checked after the delete below.
        Dim Pids As New List(Of ProcessInstance)
        Manager.PIDs_Insert(Macro.Id, ELDANORPrograms.GetStudents, ExternalPrograms.iMacros, Pids)
        Manager.PIDs_Insert(Second.Id, ELDANORPrograms.GetStudents, ExternalPrograms.Excel, Pids)
        ' A stored PID that another program's process now has.
        Manager.PIDs_Insert(First.Id, ELDANORPrograms.GetStudents, ExternalPrograms.iMacros, Pids)
        ' Only the rows stored for ExternalPrograms.iMacros come back, in insert order. Second's
        ' row is left out because it is stored for Excel.
        Assert.Equal({Macro.Id, First.Id}, Manager.PIDs_Select(ELDANORPrograms.GetStudents, ExternalPrograms.iMacros).Select(Function(P) P.PID))
        ' Only Macro is expected to exit. First's PID is stored under the same program, but its
        ' process has another name and keeps running.
        Manager.PIDs_KillAll(ELDANORPrograms.GetStudents, ExternalPrograms.iMacros)
        Assert.True(Macro.WaitForExit(5000))
        Assert.False(First.HasExited)
        Assert.False(Second.HasExited)
        ' Afterwards no row is left for that program, not even First's row, whose process was not
        ' stopped.
        Assert.Empty(Manager.PIDs_Select(ELDANORPrograms.GetStudents, ExternalPrograms.iMacros))
        ' Pids(1) is Second's record, the second one inserted. Deleting it leaves Macro's and
        ' First's records in order.
        Manager.PIDs_Delete(Pids(1).ID, Pids)
        Assert.Equal({Macro.Id, First.Id}, Pids.Select(Function(P) P.PID))
        ' A limit of 0 stops every process with this name, so both copies exit and the count drops
        ' to 0.
        Manager.KillProgramIfItRunsLongerThan(0, Name)
        Assert.True(First.WaitForExit(5000))
        Assert.True(Second.WaitForExit(5000))
        Assert.Equal(0, Manager.CheckIfProgramIsRunningNumberOfTime(Name))
    End Sub

    <Fact>
    Public Sub LectioHelpersStopTheirProgramsOnlyWhenNoLectioJobRuns()
        ' The stubs folder is four levels above the test binaries. Putting it first on PATH means
        ' programs started by name are found there before the system ones.
        Dim Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "WindowsCommands"))
        Environment.SetEnvironmentVariable("PATH", Stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim Manager = Host.Start()
        Dim Macro = StartOwnProcess("imacros" & Guid.NewGuid().ToString("N").Substring(0, 6))
        ' No ConfigurationTable row names a template yet, and this call leaves the macro process
        ' running.
        Manager.CheckForLectioTemplates(ELDANORPrograms.GetStudents)
        Assert.False(Macro.HasExited)
        SqlServer.Execute(Manager, "Insert Into ConfigurationTable (Template, GetUserLectio_ID, TypeOfStudent) Values ('Lectio', 1, 'Lectio-student')")
        ' A process named PasswordSync now runs alongside the configured template row.
        Dim Running = StartOwnProcess("PasswordSync")
        Manager.CheckForLectioTemplates(ELDANORPrograms.GetStudents)
        Assert.False(Macro.HasExited)
        ' Called for PasswordSync, the macro process is stopped, while the call for GetStudents
        ' just above left it running.
        Manager.CheckForLectioTemplates(ELDANORPrograms.PasswordSync)
        Assert.True(Macro.WaitForExit(5000))
        Running.Kill()
        ' Nothing is asserted here; the call only has to finish without an exception.
        Manager.CleanUpTempFolders(True)

        Dim Export As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        File.WriteAllText(Export, "a;b")
        ' An existing file that no one holds open gives True, and its content is left as it was. A
        ' missing file throws an Exception.
        Assert.True(Manager.LectioFileInUse(Export))
        Assert.Equal("a;b", File.ReadAllText(Export))
        Assert.Throws(Of Exception)(Function() Manager.LectioFileInUse(Export & ".missing"))
    End Sub

    <Fact>
    Public Sub FailsafeAndServerSettingsGateTheRun()
        Dim Manager = Host.Start()
        ' With no setting made, GetStudents may run. A value of 1 blocks it and 2 allows it again.
        Assert.True(Manager.Failsafe_GetAllow2Run(ELDANORPrograms.GetStudents))
        Manager.Failsafe_SetAllow2Run(ELDANORPrograms.GetStudents, 1)
        Assert.False(Manager.Failsafe_GetAllow2Run(ELDANORPrograms.GetStudents))
        Manager.Failsafe_SetAllow2Run(ELDANORPrograms.GetStudents, 2)
        Assert.True(Manager.Failsafe_GetAllow2Run(ELDANORPrograms.GetStudents))
        ' The log row keeps the program name and the text exactly as given, including the single
        ' quotes.
        Manager.Failsafe_InsertLog(ELDANORPrograms.GetStudents, "Too many deletes: 'Lectio'")
        Assert.Equal("GetStudents|Too many deletes: 'Lectio'", SqlServer.Scalar(Manager, "Select ELDANORProgram + '|' + ErrorText From FailSafe_Log"))
        ' Once the Failsafe rows are deleted, GetStudents reads as not allowed. For the other
        ' program, the same value 1 still reads as allowed.
        SqlServer.Execute(Manager, "Delete Failsafe")
        Assert.False(Manager.Failsafe_GetAllow2Run(ELDANORPrograms.GetStudents))
        Manager.Failsafe_SetAllow2Run(ELDANORPrograms.ExportUserInfoToAdminSystemsLectio, 1)
        Assert.True(Manager.Failsafe_GetAllow2Run(ELDANORPrograms.ExportUserInfoToAdminSystemsLectio))

        ' RunOnServer holds server names separated by semicolons. Only the upper-cased machine
        ' name is in the "Sync" list.
        SqlServer.Execute(Manager, "Insert Into Services (Name, RunOnServer) Values ('Sync', 'other;" & Environment.MachineName.ToUpper() & "'), ('Elsewhere', 'other;')")
        ' Check4RunOnServer also sets SaveToSQLLog to its own result, so that property follows the
        ' last service checked.
        Assert.True(Manager.Check4RunOnServer("Sync"))
        Assert.True(Manager.SaveToSQLLog)
        Assert.False(Manager.Check4RunOnServer("Elsewhere"))
        Assert.False(Manager.SaveToSQLLog)
        Assert.False(Manager.Check4RunOnServer("Unknown"))
    End Sub

    <Fact>
    Public Sub CustomCommandsSettingsAndMetadataComeFromTheirTables()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into ImportFromDB (StudieNr, Fornavne, Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, Action, Aktivitet) Values ('ann1', 'Ann', 'Pupils', 'Pupils', 1, 1, 'Add', '1a'), ('bo2', 'Bo', 'Pupils', 'Pupils', 1, 1, 'Add', '1a')
Insert Into CustomSQLCommands (ProgramName, RunAfterAddonFile, Priority, Description, SQLCommand, CustomProgramStuff) Values
 ('GetStudents', 0, 2, 'Second', 'Update ImportFromDB Set Fornavne = Fornavne + ''!''', Null),
 ('GetStudents', 0, 1, 'First', 'Update ImportFromDB Set Fornavne = Upper(Fornavne)', Null),
 ('GetStudents', 1, 1, 'Later', 'Delete ImportFromDB', Null),
 ('AddUsers2FronterGroups', 0, 1, 'Club', 'Select StudieNr From ImportFromDB Where StudieNr = ''ann1''', '<Root><AddUser2Group/><Activity>Chess</Activity><ShortDescription>CH</ShortDescription><Description>Chess club</Description><DisplayName>Chess</DisplayName></Root>')")
        ' With False, both rows with RunAfterAddonFile 0 are applied, turning "Ann" into "ANN!".
        ' The Delete row has flag 1 and is skipped; the count of 3 later depends on that.
        Manager.RunCustomSQLCommands(ELDANORPrograms.GetStudents, False)
        Assert.Equal("ANN!", SqlServer.Scalar(Manager, "Select Fornavne From ImportFromDB Where StudieNr = 'ann1' And Aktivitet = '1a'"))
        ' The command selects ann1 and adds a row for the Chess activity. Its Action is Add,
        ' ShortDescription and Description fill Kort_Betegnelse and ActivityDescription, and
        ' Template is copied from ann1's row. That gives 2 + 1 = 3 rows.
        Manager.RunCustomSQLCommands(ELDANORPrograms.AddUsers2FronterGroups, False)
        Assert.Equal("ann1|Add|CH|Chess club|Pupils", SqlServer.Scalar(Manager, "Select StudieNr + '|' + Action + '|' + Kort_Betegnelse + '|' + ActivityDescription + '|' + Template From ImportFromDB Where Aktivitet = 'Chess'"))
        Assert.Equal(3, SqlServer.Scalar(Manager, "Select Count(*) From ImportFromDB"))

        ' Each row yields one entry, and duplicates are kept.
        Assert.Equal({"Pupils", "Pupils"}, Manager.GetTemplates("Select Template From ImportFromDB Where Aktivitet = '1a'", ELDANORPrograms.GetStudents))
        Assert.False(Manager.DoesAnyTimeTableBlocksExist())
        ' Any row in SkemaBrikkerNewEntries makes the result True, whatever its value.
        SqlServer.Execute(Manager, "Insert Into SkemaBrikkerNewEntries (SkemaBegivenhed_ID) Values ('CheckRecord = FinalSuccess')")
        Assert.True(Manager.DoesAnyTimeTableBlocksExist())
        Dim UseSLI, Both As Boolean
        ' Both results come back through the ByRef arguments. A UseSLI of 'YES' turns the first
        ' one on. With no Table_DatabaseInformation row, the call throws.
        Manager.GetSLISettings(UseSLI, Both)
        Assert.Equal({False, False}, {UseSLI, Both})
        SqlServer.Execute(Manager, "Update Table_DatabaseInformation Set UseSLI = 'YES'")
        Manager.GetSLISettings(UseSLI, Both)
        Assert.Equal({True, False}, {UseSLI, Both})
        SqlServer.Execute(Manager, "Delete Table_DatabaseInformation")
        Assert.Throws(Of Exception)(Sub() Manager.GetSLISettings(UseSLI, Both))
    End Sub

    <Fact>
    Public Sub MetadataIsFilledForTheUser()
        Dim Manager = Host.Start()
        SqlServer.Execute(Manager, "
Insert Into Students (StudieNr, Template, PrimaryTemplate, TemplateNumber, PrimaryTemplateNumber, AfdelingsNavn, Aktivitet) Values ('ann1', 'Staff', 'Staff', 4, 4, 'Math', '1a'), ('ann1', 'Staff', 'Staff', 4, 4, 'Math', '1b')
Insert Into Metadata (MetadataProgram, SettingsID, KeyName, StaticTextPre, DBField, StaticTextPost, Required, ObjectName) Values
 (1, 0, 'position1', 'Dept:', 'AfdelingsNavn', '', 1, 'Folder'), (1, 0, 'position2', '', 'Aktivitet', '.', 0, ''), (1, 0, 'position3', '', 'City', '', 0, ''), (2, 0, 'other', '', 'Aktivitet', '', 0, '')")
        ' Only the three rows of MetadataProgram 1 come back, in position order. Both Students
        ' rows share "Math", so it appears once, while "1a" and "1b" are joined with ";". City is
        ' null, so its Value is "" and FoundInTable is False. "Dept:" comes back in StaticTextPre
        ' instead of being added to Value.
        Dim Options As New ELDANOR.Metadata.MetadataOptions With {.MetadataProgram = ELDANOR.Metadata.MetadataPrograms.Buanco, .Username = "ann1", .Separator = ";"}
        Dim Items = Manager.GetMetadata(Options)
        Assert.Equal({"position1=Math|True|Dept:|Folder|Staff|4", "position2=1a;1b|True||||4", "position3=|False||||4"}, Items.Select(Function(M) M.KeyName & "=" & M.Value & "|" & M.FoundInTable & "|" & M.StaticTextPre & "|" & M.ObjectName & "|" & If(M.KeyName = "position1", M.Template, "") & "|" & M.TemplateNumber))
        ' When values are not joined, position2 keeps only the first row's value, "1a".
        Options.JoinValues = False
        Assert.Equal("1a", Manager.GetMetadata(Options)(1).Value)
        ' No Metadata rows exist for this program, so the list is empty.
        Options.MetadataProgram = ELDANOR.Metadata.MetadataPrograms.CasePoint
        Assert.Empty(Manager.GetMetadata(Options))
    End Sub
End Class
